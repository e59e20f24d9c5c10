Imports System.ComponentModel
Imports System.ComponentModel.DataAnnotations
Imports System.Data.SqlClient
Imports System.Drawing
Imports System.IO
Imports System.Net.Http
Imports System.Text
Imports System.Text.RegularExpressions

Imports System.Windows.Forms
Imports System.Security.Cryptography
Imports System.Xml.Serialization

Imports Newtonsoft.Json
Imports FlexCel.Report
Imports FlexCel.Core

Imports DevExpress.XtraEditors
Imports DevExpress.XtraGrid
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.XtraGrid.Views.BandedGrid
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraGrid.Columns
Imports DevExpress.XtraEditors.DXErrorProvider
Imports DevExpress.Data.Filtering

Imports MailBee
Imports MailBee.Pop3Mail

Partial Public Class SmartTaskProcessor
    Inherits DevExpress.XtraEditors.XtraUserControl

    ''' <summary>
    ''' Runs one queued task from dsTaskQueue against paramDBConnectionString on the calling
    ''' thread, dispatching on TaskType. Each branch logs its own failures and carries on, so
    ''' the method returns normally even when every step failed. The process log and the error
    ''' log are the only record of the outcome.
    ''' </summary>
    Private Sub DoTaskByManual(ByVal paramTaskRecordID As String, ByVal paramDBConnectionString As String)
        ' The Select below fills this once, so it is a fixed array. Queue rows added to the table
        ' while this method runs are not picked up until the next call, and the loop never sees
        ' more rows than matched at the start.
        Dim drw As DataRow()
        ' The current queue row. Every SmartSyncManager below is built from it, and the branches
        ' that need AcDBConnectionID, DBDatabaseName, ParentDBDatabaseName, CustomScripts or
        ' TaskDescription read them from it. It is also the row Finally stamps with ProcessTime.
        Dim dra As DataRow
        Dim TaskType As String
        Dim FromDateTime As DateTime, ToDateTime As DateTime
        ' Both are written only in Finally. ElapsedTime is the raw span since the row started, and
        ' TotElapsedTime is the two-digit hours, minutes and seconds text built from it for the
        ' end-of-task log lines.
        Dim ElapsedTime As TimeSpan, TotElapsedTime As String
        ' Read once per row. It is the label of every Database line written to the error log, by
        ' every branch and by the outer Catch.
        Dim currDatabaseName As String

        ' Declared outside the Try so the Finally block can reach it. A new connection is assigned
        ' before the Try on each pass, so Finally always closes the current row's connection,
        ' never a previous row's and never Nothing.
        Dim dbConnection As SqlConnection

        ' Matches every queued row with this TaskRecordID. If none match, the method does
        ' nothing and logs nothing. If several match, they run one after another, each with
        ' its own connection and its own log block.
        drw = dsTaskQueue.Tables(FTableTaskQueue).Select(String.Format("TaskRecordID = '{0}'", paramTaskRecordID), "")
        ' Unlike DoTaskAsync, no IsProcessed filter and no due-time check apply here, so a matched
        ' row runs even if it is not yet due or was already processed. Select is given no sort, so
        ' rows that share a record ID run in whatever order Select returns them.
        For Each dra In drw
            FromDateTime = Convert.ToDateTime(dra("TaskTime"))
            ' TaskType is the key the long If chain compares with each
            ' SmartLib.SystemTaskTypeToString value. A value that matches no branch runs nothing:
            ' the log shows the Database and begin lines, then at once the end, elapsed and dash
            ' lines, and neither log records an error.
            TaskType = dra("TaskType").ToString
            ' The elapsed time logged in Finally is measured from this point.
            FromDateTime = Now()

            ' One connection per task row. Every branch that takes dbConnection receives it
            ' already open, and Finally closes it however the branch ends.
            dbConnection = New SqlConnection(paramDBConnectionString)
            ' paramDBConnectionString is used for every matched row, and the row's own
            ' DBConnectionString column is not read in this method, so the caller decides where
            ' each task runs. The name here comes from the row instead, so both logs carry the
            ' row's label even when the caller's string points at another database.
            currDatabaseName = dra("DBDatabaseName").ToString

            Try
                ' DoEvents lets the log and progress controls repaint before the blocking
                ' Open. It also dispatches queued clicks and keys, so event handlers on this
                ' control can run while a task is between steps. The same holds for every
                ' DoEvents call below.
                Application.DoEvents()
                ' Open sits inside the Try, so a connection failure is logged by the outer
                ' handler and the row is still stamped.
                dbConnection.Open()

                ' The database line is written before the begin line so that each task's block
                ' in the log opens with the database it ran against.
                DoAddLog(String.Format("Task: Database: {0}", currDatabaseName))
                ' This line and the Database line are both written only after Open succeeds. When
                ' Open fails, the row's block in the process log has no begin line: it opens with
                ' the Task error line from the outer Catch, followed by the end, elapsed and dash
                ' lines. The timestamp is day-month-year with a 24-hour clock.
                DoAddLog(String.Format("Task: {0} begin {1}...", TaskType, Now().ToString("dd-MM-yyyy HH:mm:ss")))
                ' The dispatch follows. Each ElseIf calls SmartLib.SystemTaskTypeToString again
                ' for its own enum value, so the chain compares strings one by one from the top
                ' and stops at the first that equals TaskType. A type near the end is reached only
                ' after every earlier comparison has failed.
                Application.DoEvents()

                'Beg of Implement Task Processing Routine
                'NOTE:
                'In this case you are allow to re-route TaskType and the entity next level Task type 

                If TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Pending_Cash_Sales) Then
                    ' Declared outside the Try so the posting loop after it can still see it when
                    ' the fill fails.
                    Dim dt As New DataTable
                    Try
                        ' If the list query fails, dt stays empty, the loop below runs zero
                        ' times, and the branch ends having posted nothing. The failure
                        ' appears only in the two log entries.
                        Using da As New SqlDataAdapter("EXEC pfGetPendingCusCashSales", dbConnection)
                            ' Fill on a connection that is already open leaves it open for the
                            ' posting calls that follow. The adapter's command keeps the default
                            ' 30-second timeout, so if pfGetPendingCusCashSales runs longer it
                            ' fails here and the branch posts nothing.
                            da.Fill(dt)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("EXEC pfGetPendingCusCashSales: {0}", ex.Message))
                        ' Every error-log entry is preceded by a Database line, so entries
                        ' from different company databases can be told apart in one error log.
                        ' Every branch writes the same pair.
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("EXEC pfGetPendingCusCashSales: {0}", ex.Message))
                    End Try

                    ' The count is taken once, before posting starts. With zero pending rows,
                    ' the branch writes nothing between the begin and end lines.
                    Dim itemsCount As Int32 = dt.Rows.Count
                    ' The progress counter is 1-based and bumped after the log line. With 3
                    ' pending rows the log reads [1/3], [2/3], [3/3].
                    Dim itemsProcessed As Int32 = 1
                    ' dt is a disconnected copy filled before posting starts. Documents that
                    ' become pending while the loop runs wait for the next run. Every document in
                    ' the copy is sent to the procedure, even one something else has posted in the
                    ' meantime.
                    For Each dr As DataRow In dt.Rows
                        ' ToString turns a DBNull DocumentNo into an empty string, which is passed
                        ' to the procedure as an empty @DocumentNo rather than skipped.
                        Dim DocumentNo As String = dr("DocumentNo").ToString
                        ' With document CS001 as the second of four pending rows, the line reads
                        ' Posting Cash Sales: CS001...[2/4].
                        DoAddLog(String.Format("Posting Cash Sales: {0}...[{1}/{2}]", DocumentNo, itemsProcessed.ToString, itemsCount.ToString))
                        Application.DoEvents()
                        ' Incremented before the call, so a failed document still advances the
                        ' counter and the next line shows the next position.
                        itemsProcessed += 1

                        ' @DocumentNo goes in as the procedure's first positional argument. The
                        ' EXEC text does not name the procedure's own parameter, so only the
                        ' position matters.
                        Try
                            ' DocumentNo goes in as a parameter, so a document number
                            ' containing a quote reaches the procedure as data. AddWithValue
                            ' sends a String as nvarchar.
                            Using SQLcmd As New SqlCommand("EXEC pfPostCusCashSales @DocumentNo", dbConnection)
                                SQLcmd.Parameters.AddWithValue("@DocumentNo", DocumentNo)
                                ' 600 seconds, that is 10 minutes per document. A document
                                ' that times out is logged, and the loop moves on to the next
                                ' one.
                                SQLcmd.CommandTimeout = 600
                                ' The row count ExecuteNonQuery returns is not read. A document
                                ' counts as posted here when no exception is raised, whatever the
                                ' procedure did inside.
                                SQLcmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            ' One failed document does not stop the rest, because each posting
                            ' is its own call inside its own Try.
                            DoAddLog(String.Format("Error on EXEC pfPostCusCashSales '{0}': {1}", DocumentNo, ex.Message))
                            DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                            ' When document CS001 times out, the error log receives Database: with
                            ' the row's database name, then Error on EXEC pfPostCusCashSales
                            ' 'CS001': with the exception message. The failing document can
                            ' therefore be found from the error log alone.
                            DoAddErrorLog(String.Format("Error on EXEC pfPostCusCashSales '{0}': {1}", DocumentNo, ex.Message))
                        End Try
                    Next

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Pending_Other_Documents) Then
                    ' Declared outside the Try, as in the cash-sales branch, so the loop below can
                    ' see it even when the list query fails.
                    Dim dt As New DataTable
                    Try
                        ' Same shape as the cash-sales branch, except that each row also names
                        ' its document type, which picks the posting procedure.
                        Using da As New SqlDataAdapter("EXEC pfGetPendingDocuments", dbConnection)
                            ' The same open-connection Fill, with the adapter's default 30-second
                            ' limit. Every row of the result must carry both a DocumentNo and a
                            ' DocumentType column for the loop below.
                            da.Fill(dt)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("EXEC pfGetPendingDocuments: {0}", ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("EXEC pfGetPendingDocuments: {0}", ex.Message))
                    End Try

                    ' With zero pending documents nothing is posted and no progress lines are
                    ' written.
                    Dim itemsCount As Int32 = dt.Rows.Count
                    Dim itemsProcessed As Int32 = 1
                    ' Each row carries its own type, so one run can mix customer, supplier, stock,
                    ' GL and member documents, and the map below sends each to its own posting
                    ' procedure.
                    For Each dr As DataRow In dt.Rows
                        ' A DBNull DocumentNo becomes an empty string and is passed to the
                        ' procedure as such.
                        Dim DocumentNo As String = dr("DocumentNo").ToString
                        ' DocumentType must be a column of the result of
                        ' pfGetPendingDocuments, alongside DocumentNo. A missing column throws
                        ' out of the loop into the outer handler and ends the task.
                        Dim DocumentType As String = dr("DocumentType").ToString
                        ' For a row of type CUSTOMER INVOICE with number INV001, third of ten, the
                        ' line reads Posting CUSTOMER INVOICE: INV001...[3/10].
                        DoAddLog(String.Format("Posting {0}: {1}...[{2}/{3}]", DocumentType, DocumentNo, itemsProcessed.ToString, itemsCount.ToString))
                        Application.DoEvents()
                        itemsProcessed += 1

                        ' spName stays empty when DocumentType matches none of the names
                        ' below. ExecuteNonQuery then throws because CommandText is empty, the
                        ' catch logs it as "Error on : ..." and the loop moves to the next
                        ' document. An unmapped type therefore shows in both logs as an error
                        ' rather than passing silently.
                        Dim spName As String = String.Empty

                        ' String.Equals is an exact, case-sensitive comparison, so the type
                        ' names coming from pfGetPendingDocuments must be upper case and
                        ' spelled exactly as here. A new document type needs its own branch
                        ' mapping the name to a posting procedure that takes the single
                        ' @DocumentNo argument.
                        If DocumentType.Equals("CUSTOMER CASH SALES") Then
                            ' String.Format only drops the fixed procedure name into the template,
                            ' giving EXEC pfPostCusCashSales @DocumentNo. The
                            ' Post_Pending_Cash_Sales task calls the same procedure, so a pending
                            ' cash sale that pfGetPendingDocuments lists can be posted by either
                            ' task.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusCashSales")
                        ElseIf DocumentType.Equals("CUSTOMER DELIVERY ORDER") Then
                            ' The eight CUSTOMER labels, from CUSTOMER CASH SALES to CUSTOMER
                            ' RECEIPT, each map to a pfPostCus procedure named with the label's
                            ' remaining words run together. DELIVERY ORDER, for example, gives
                            ' pfPostCusDeliveryOrder.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusDeliveryOrder")
                        ElseIf DocumentType.Equals("CUSTOMER DELIVERY RETURN") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusDeliveryReturn")
                        ElseIf DocumentType.Equals("CUSTOMER INVOICE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusInvoice")
                        ElseIf DocumentType.Equals("CUSTOMER CREDIT NOTE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusCreditNote")
                        ElseIf DocumentType.Equals("CUSTOMER DEBIT NOTE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusDebitNote")
                        ElseIf DocumentType.Equals("CUSTOMER ADJUSTMENT") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusAdjustment")
                        ElseIf DocumentType.Equals("CUSTOMER RECEIPT") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostCusReceipt")

                        ElseIf DocumentType.Equals("SUPPLIER GRN") Then
                            ' The label GRN maps to pfPostSupGoodsReceiveNote, so searching the
                            ' procedure names for the label's abbreviation finds nothing.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupGoodsReceiveNote")
                        ElseIf DocumentType.Equals("SUPPLIER GOODS RETURN") Then
                            ' SUPPLIER GOODS RETURN maps to pfPostSupGoodsReturnNote, which adds
                            ' Note to the label's words.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupGoodsReturnNote")
                        ElseIf DocumentType.Equals("SUPPLIER INVOICE") Then
                            ' Supplier invoice, credit note, debit note and adjustment follow the
                            ' customer pattern, with pfPostSup in place of pfPostCus.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupInvoice")
                        ElseIf DocumentType.Equals("SUPPLIER CREDIT NOTE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupCreditNote")
                        ElseIf DocumentType.Equals("SUPPLIER DEBIT NOTE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupDebitNote")
                        ElseIf DocumentType.Equals("SUPPLIER ADJUSTMENT") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupAdjustment")
                        ElseIf DocumentType.Equals("SUPPLIER PAYMENT") Then
                            ' SUPPLIER PAYMENT maps to pfPostSupPaymentVoucher, so the procedure
                            ' name has Voucher where the label says only Payment. It is the last
                            ' of the seven supplier labels.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostSupPaymentVoucher")

                        ElseIf DocumentType.Equals("STOCK TRANSIT") Then
                            ' The nine STOCK labels, from STOCK TRANSIT to STOCK OPENING, map to
                            ' pfPostStock procedures named after the label with its spaces
                            ' dropped. STOCK WRITE OFF, for example, gives pfPostStockWriteOff.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockTransit")
                        ElseIf DocumentType.Equals("STOCK TRANSFER") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockTransfer")
                        ElseIf DocumentType.Equals("STOCK ADJUSTMENT") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockAdjustment")
                        ElseIf DocumentType.Equals("STOCK RECEIVE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockReceive")
                        ElseIf DocumentType.Equals("STOCK ISSUE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockIssue")
                        ElseIf DocumentType.Equals("STOCK WRITE OFF") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockWriteOff")
                        ElseIf DocumentType.Equals("STOCK ASSEMBLY") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockAssembly")
                        ElseIf DocumentType.Equals("STOCK TAKE") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockTake")
                        ElseIf DocumentType.Equals("STOCK OPENING") Then
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostStockOpening")

                        ElseIf DocumentType.Equals("GL JOURNAL ENTRY") Then
                            ' GL JOURNAL ENTRY goes to pfPostAccJournalEntry: the GL in the label
                            ' becomes Acc in the procedure name.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostAccJournalEntry")
                        ElseIf DocumentType.Equals("MEMBER REDEMPTION") Then
                            ' MEMBER REDEMPTION goes to pfPostMemberPointRedemption, which adds
                            ' Point. It is the last of the 26 labels in this map: 8 customer, 7
                            ' supplier, 9 stock, and these two.
                            spName = String.Format("EXEC {0} @DocumentNo", "pfPostMemberPointRedemption")
                        End If

                        ' Each document gets its own Try, so both the empty-spName case and any
                        ' posting error stay confined to this one document.
                        Try
                            ' The command text is the full EXEC built above, for example EXEC
                            ' pfPostSupInvoice @DocumentNo, sent as a plain text batch.
                            Using SQLcmd As New SqlCommand(spName, dbConnection)
                                ' Every procedure in the map above receives the same single
                                ' @DocumentNo parameter. A posting procedure that needs more
                                ' arguments needs its own call rather than an entry in this
                                ' list.
                                SQLcmd.Parameters.AddWithValue("@DocumentNo", DocumentNo)
                                ' Ten minutes per document. A timeout is caught below, and the
                                ' loop carries on with the next row.
                                SQLcmd.CommandTimeout = 600
                                ' Documents are posted in the order pfGetPendingDocuments
                                ' returns them. If one document has to be posted before
                                ' another, that order must come from the procedure.
                                SQLcmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            ' spName holds the full EXEC text, so the log shows which
                            ' procedure failed, for example "Error on EXEC pfPostCusInvoice
                            ' @DocumentNo: ...". The document number itself appears only in
                            ' the progress line above.
                            DoAddLog(String.Format("Error on {0}: {1}", spName, ex.Message))
                            DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                            ' The error text names the procedure but not the document, so two
                            ' failed documents of the same type leave entries that differ only in
                            ' their exception messages.
                            DoAddErrorLog(String.Format("Error on {0}: {1}", spName, ex.Message))
                        End Try

                    Next

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Deferred_Stock_Cost) Then
                    Dim dt As New DataTable
                    Try
                        ' If the deferred list cannot be read, no stock cost is regenerated
                        ' and only this error is logged.
                        Using da As New SqlDataAdapter("EXEC pfGetPendingStockInDeferredList", dbConnection)
                            ' The list query keeps the adapter's 30-second default, unlike the
                            ' three-hour limit each item's regeneration gets below.
                            da.Fill(dt)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("EXEC pfGetPendingStockInDeferredList: {0}", ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("EXEC pfGetPendingStockInDeferredList: {0}", ex.Message))
                    End Try

                    ' Each row is one stock item in one UOM for one company, and each gets its
                    ' own regeneration call and its own Try.
                    Dim itemsCount As Int32 = dt.Rows.Count
                    Dim itemsProcessed As Int32 = 1
                    ' dt holds one row per combination of stock, UOM and company. Rows are
                    ' regenerated one call at a time, in the order the list procedure returns
                    ' them.
                    For Each dr As DataRow In dt.Rows
                        ' The three ids are read as text. A DBNull in any of them becomes an empty
                        ' string and is sent as such.
                        Dim AcCompanyID As String = dr("AcCompanyID").ToString
                        Dim AcStockID As String = dr("AcStockID").ToString
                        Dim AcStockUOMID As String = dr("AcStockUOMID").ToString

                        ' Only AcStockID is logged. Two rows for the same stock in different
                        ' UOMs or companies show the same id in the progress lines, told apart
                        ' only by their position.
                        DoAddLog(String.Format("Posting Stock: {0}...[{1}/{2}]", AcStockID, itemsProcessed.ToString, itemsCount.ToString))
                        Application.DoEvents()
                        itemsProcessed += 1

                        ' The reconnect check sits inside this item's Try, so a failed reopen is
                        ' logged against this item and the loop still moves on to the next one.
                        Try
                            ' This loop alone checks the connection between items, because
                            ' each call may run for hours. If an earlier item left the
                            ' connection in any state other than Open, it is closed and
                            ' reopened so the remaining items still run. Close on an already
                            ' closed connection is harmless.
                            If dbConnection.State <> ConnectionState.Open Then
                                dbConnection.Close()
                                ' If this Open fails, the next item tries again, because the state
                                ' check repeats for every row.
                                dbConnection.Open()
                            End If
                            ' The two 'N' arguments are fixed literals, and the three ids go
                            ' in as parameters in the order stock, UOM, company. The procedure
                            ' receives them by position, so the order in this text must match
                            ' its signature.
                            Using SQLcmd As New SqlCommand("EXEC pfRegenStockCostByStockInDeferredList 'N', @AcStockID, @AcStockUOMID, @AcCompanyID, 'N'", dbConnection)
                                SQLcmd.Parameters.AddWithValue("@AcStockID", AcStockID)
                                SQLcmd.Parameters.AddWithValue("@AcStockUOMID", AcStockUOMID)
                                ' AddWithValue sends all three ids as nvarchar text, whatever
                                ' types the procedure declares. Any conversion to the declared
                                ' types happens on the server.
                                SQLcmd.Parameters.AddWithValue("@AcCompanyID", AcCompanyID)
                                ' 3 * 60 * 60 = 10,800 seconds, a three-hour limit per stock
                                ' item, against the 600 seconds used everywhere else in this
                                ' method.
                                SQLcmd.CommandTimeout = 3 * 60 * 60
                                ' As with the posting calls, the row count is ignored. Only an
                                ' exception marks the item as failed.
                                SQLcmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            ' The logged text rebuilds the call with the actual values quoted,
                            ' for example EXEC pfRegenStockCostByStockInDeferredList 'N',
                            ' 'S001', 'PCS', 'C01', 'N'. This gives the exact call that failed
                            ' for each item.
                            DoAddLog(String.Format("Error on EXEC pfRegenStockCostByStockInDeferredList 'N', '{0}', '{1}', '{2}', 'N': {3}", AcStockID, AcStockUOMID, AcCompanyID, ex.Message))
                            DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                            DoAddErrorLog(String.Format("Error on EXEC pfRegenStockCostByStockInDeferredList 'N', '{0}', '{1}', '{2}', 'N': {3}", AcStockID, AcStockUOMID, AcCompanyID, ex.Message))
                        End Try
                    Next

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Recalculate_Stock_Balance) Then
                    ' A single call with no per-row progress. The 600-second limit applies to
                    ' the whole recalculation, not to each item.
                    Dim strSQL As String = "EXEC pfStockBalanceRecalculateAll"

                    ' The Executing line is written inside the Try, before the command runs, so it
                    ' appears even when the call fails, and the failure line then follows it.
                    Try
                        ' {0}{0} repeats vbCrLf, which leaves a blank line between the heading
                        ' and the SQL text.
                        DoAddLog(String.Format("Executing Recalculate Stock Balance...{0}{0}{1}", vbCrLf, strSQL))
                        ' Sent as CommandType.Text, the SqlCommand default, so the EXEC inside the
                        ' string is what calls the procedure.
                        Using SQLcmd As New SqlCommand(strSQL, dbConnection)
                            SQLcmd.CommandTimeout = 600
                            ' One call covers all stock. There is no item list and no counter, so
                            ' the process log shows only the Executing line and, on failure, the
                            ' error.
                            SQLcmd.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' The entry reads Error on Recalculate Stock Balance EXEC
                        ' pfStockBalanceRecalculateAll, then a line break and the exception
                        ' message.
                        DoAddLog(String.Format("Error on Recalculate Stock Balance {0}{1}{2}", strSQL, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Error on Recalculate Stock Balance {0}{1}{2}", strSQL, vbCrLf, ex.Message))
                    End Try

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Recalculate_Customer_Balance) Then
                    ' Same pattern as the stock balance recalculation: one procedure call, one
                    ' 600-second limit, and failure logged with the command text.
                    Dim strSQL As String = "EXEC pfRecalculateCustomerBalance"

                    Try
                        DoAddLog(String.Format("Executing Recalculate Customer Balance...{0}{0}{1}", vbCrLf, strSQL))
                        Using SQLcmd As New SqlCommand(strSQL, dbConnection)
                            SQLcmd.CommandTimeout = 600
                            SQLcmd.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' The failure text repeats the EXEC line before the message, so the error
                        ' log shows which of the three recalculations failed.
                        DoAddLog(String.Format("Error on Recalculate Customer Balance {0}{1}{2}", strSQL, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Error on Recalculate Customer Balance {0}{1}{2}", strSQL, vbCrLf, ex.Message))
                    End Try

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Recalculate_Member_Points) Then
                    ' Same single-call pattern, for member point balances.
                    Dim strSQL As String = "EXEC pfRecalculateMemberPointBalance"

                    Try
                        DoAddLog(String.Format("Executing Recalculate Member Points...{0}{0}{1}", vbCrLf, strSQL))
                        Using SQLcmd As New SqlCommand(strSQL, dbConnection)
                            ' Ten minutes for the whole member point recalculation, in one call.
                            SQLcmd.CommandTimeout = 600
                            SQLcmd.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on Recalculate Member Points {0}{1}{2}", strSQL, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Error on Recalculate Member Points {0}{1}{2}", strSQL, vbCrLf, ex.Message))
                    End Try

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Reindex_Database) Then
                    Dim dt As New DataTable
                    Try
                        ' Only base tables are listed, so views are never reindexed.
                        ' Alphabetical order keeps the [n/total] positions comparable between
                        ' runs.
                        Using da As New SqlDataAdapter("SELECT TABLE_NAME AS TableName FROM information_schema.tables WHERE table_type = 'base table' ORDER BY TABLE_NAME", dbConnection)
                            ' Only TABLE_NAME is selected, without TABLE_SCHEMA. Tables with the
                            ' same name in two schemas therefore appear as two rows with that
                            ' name, and each time the procedure receives only the bare name.
                            da.Fill(dt)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' If the table list cannot be read, nothing is reindexed and only this
                        ' error is logged.
                        DoAddLog(String.Format("Failed to retrieve database table list: {0}", ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to retrieve database table list: {0}", ex.Message))
                    End Try

                    Dim itemsCount As Int32 = dt.Rows.Count
                    Dim itemsProcessed As Int32 = 1
                    ' Tables are processed in name order, one call each, on the same open
                    ' connection.
                    For Each dr As DataRow In dt.Rows
                        Dim TableName As String = dr("TableName").ToString
                        ' For a table named Customer, third of forty, the line reads Reindexing
                        ' Table: Customer...[3/40].
                        DoAddLog(String.Format("Reindexing Table: {0}...[{1}/{2}]", TableName, itemsProcessed.ToString, itemsCount.ToString))
                        Application.DoEvents()
                        itemsProcessed += 1

                        Try
                            ' As with DocumentNo, the name goes in as the first positional
                            ' argument of pfReindexDatatable.
                            Using SQLcmd As New SqlCommand("EXEC pfReindexDatatable @TableName", dbConnection)
                                ' The table name goes in as a parameter. Each table has its
                                ' own 10-minute limit and its own Try, so one failed table
                                ' does not stop the rest.
                                SQLcmd.Parameters.AddWithValue("@TableName", TableName)
                                SQLcmd.CommandTimeout = 600
                                ' The returned count is ignored. A table counts as done when no
                                ' exception is raised.
                                SQLcmd.ExecuteNonQuery()
                                Application.DoEvents()
                            End Using
                        Catch ex As Exception
                            DoAddLog(String.Format("Error on Reindexing Table '{0}': {1}", TableName, ex.Message))
                            DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                            ' The table name is quoted in both logs, so a failed table can be
                            ' found from the error log alone.
                            DoAddErrorLog(String.Format("Error on Reindexing Table '{0}': {1}", TableName, ex.Message))
                        End Try
                    Next

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_Lazada_Sync_Access_Token) Then
                    ' Token-refresh and marketplace branches build a SmartSyncManager from the
                    ' task row and pass it the already open connection. The returned text is
                    ' the error, and String.Empty counts as success.
                    Dim ssm As New SmartSyncManager(dra)
                    ' The manager is built from the task row only. It is given no progress bar,
                    ' label or error buffer, so the returned string is the only failure report
                    ' this branch reads. dbConnection goes in already open, and Finally closes it
                    ' once the call returns.
                    Dim errorMsg As String = ssm.DoProcess_Refresh_Lazada_Sync_Access_Token(dbConnection)
                    ' Any non-empty text counts as failure and is written to both logs.
                    If errorMsg <> String.Empty Then
                        ' In Visual Basic, a string comparison treats Nothing as equal to an empty
                        ' string. A Nothing return therefore also counts as success and reaches
                        ' neither log.
                        DoAddLog(String.Format("Error on [Refresh Lazada Access Token]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        ' The two logs word the same failure differently. The process log says
                        ' Error on [Refresh Lazada Access Token]: and the error log says Failed to
                        ' refresh access token for Lazada Store:, each followed by a line break
                        ' and the returned text.
                        DoAddErrorLog(String.Format("Failed to refresh access token for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_Shopee_Sync_Access_Token) Then
                    ' Same shape as the Lazada token refresh: the row goes in at construction, the
                    ' open connection goes in to the call, error text comes out, and there are no
                    ' progress controls.
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Refresh_Shopee_Sync_Access_Token(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh Shopee Access Token]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_Boost_API_Token) Then
                    ' The Boost token refresh follows the same pattern. Its error log line names a
                    ' Boost Outlet rather than a store.
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Refresh_Boost_API_Token(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh Boost API Token]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Boost Outlet: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVan_Products) Then
                    ' The CalteVan product, order, customer and invoice branches pass only the row
                    ' and the connection. Among the CalteVan branches, only Sync_CalteVan_Quantity
                    ' hands over the progress controls.
                    Dim ssm As New SmartSyncManager(dra)
                    ' An exception thrown out of this call skips the check below and goes to the
                    ' outer Catch, which logs it as Task:, the task type and the error.
                    Dim errorMsg As String = ssm.DoProcess_Download_CalteVan_Products(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan Products]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for CalteVan Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVan_Orders) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Download_CalteVan_Orders(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan Orders]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for CalteVan Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVan_Customers) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Download_CalteVan_Customers(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan Customers]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download customers for CalteVan Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_CalteVan_CusInvoice) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' This branch does not run the order download first. Each CalteVan step is its
                    ' own task type and runs only when its own row does.
                    Dim errorMsg As String = ssm.DoProcess_Generate_CalteVan_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate CalteVan Customer Invoice]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for CalteVan Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_CalteVan_Quantity) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' The progress bar and label are handed over before the call so the
                    ' manager holds them while it runs. Branches that skip these two lines
                    ' never give the manager these controls.
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Sync_CalteVan_Quantity(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync CalteVan Quantity]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for CalteVan Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Lazada_Products) Then
                    ' Product download gets no progress controls. Of the Lazada marketplace
                    ' branches, orders and quantity sync get them, and products and invoice
                    ' generation do not.
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Download_Lazada_Products(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download Lazada Products]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Lazada_Orders) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Download_Lazada_Orders(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download Lazada Orders]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_Lazada_CusInvoice) Then
                    ' Invoice generation gets neither the progress bar nor the label.
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Generate_Lazada_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate Lazada Customer Invoice]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Lazada_Quantity) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ' The returned string alone decides the outcome. An empty or Nothing result
                    ' writes nothing to either log.
                    Dim errorMsg As String = ssm.DoProcess_Sync_Lazada_Quantity(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Lazada Quantity]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Shopee_Products) Then
                    ' All four Shopee branches (products, orders, invoice and quantity) hand over
                    ' the progress controls. In the Lazada set, products and invoice do not.
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Download_Shopee_Products(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopee Products]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_Shopee_Orders) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Download_Shopee_Orders(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopee Orders]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_Shopee_CusInvoice) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Generate_Shopee_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate Shopee Customer Invoice]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Shopee_Quantity) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Sync_Shopee_Quantity(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Shopee Quantity]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Items) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ' DoProcess_Download_CalteVanERP_Items returns a task. Reading .Result waits
                    ' for it to finish and takes its string, so the call is complete before
                    ' Finally closes the connection. An exception inside the task arrives wrapped
                    ' in an AggregateException and goes to the outer Catch.
                    Dim errorMsg As String = ssm.DoProcess_Download_CalteVanERP_Items(dbConnection).Result
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan ERP Items]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download items for CalteVan ERP Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Products) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ' Products are fetched the same way, by waiting on the returned task through
                    ' .Result.
                    Dim errorMsg As String = ssm.DoProcess_Download_CalteVanERP_Products(dbConnection).Result
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan ERP Products]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for CalteVan ERP Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_CalteVanERP_Orders) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ' Orders are fetched the same way. The remaining CalteVanERP branches below
                    ' call methods that return the string directly, without .Result.
                    Dim errorMsg As String = ssm.DoProcess_Download_CalteVanERP_Orders(dbConnection).Result
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download CalteVan ERP Orders]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for CalteVan ERP Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_CalteVanERP_SalesOrder) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Generate_CalteVanERP_SalesOrder(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate CalteVan ERP Sales Order]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate sales order for CalteVan ERP Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_CalteVanERP_CusInvoice) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Generate_CalteVanERP_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate CalteVan ERP Customer Invoice]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for CalteVan ERP Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_CalteVanERP_StockAdjustment) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Sync_CalteVanERP_StockAdjustment(dbConnection)
                    If errorMsg <> String.Empty Then
                        ' Both logs name the direction, to CalteVan ERP. The Download branches
                        ' above name the kind of record fetched instead.
                        DoAddLog(String.Format("Error on [Sync Stock Adjustment to CalteVan ERP]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync Stock Adjustment to CalteVan ERP Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Custom_Scripts) Then
                    ' The row's CustomScripts text runs as one batch through ExecuteNonQuery,
                    ' so any result sets it produces are discarded. The branch reports only
                    ' completion or the exception message.
                    Dim CustomScripts As String = dra("CustomScripts").ToString

                    ' An empty CustomScripts value, including a DBNull that ToString turned into
                    ' an empty string, reaches ExecuteNonQuery with no command text. That throws,
                    ' and the Catch logs it like any other script error.
                    Try
                        ' The whole script is logged before it runs and again with the error,
                        ' so a failure can be matched to the exact text that was executed.
                        DoAddLog(String.Format("Executing Custom Scripts...{0}{0}{1}", vbCrLf, CustomScripts))
                        ' The script goes to the server as one text batch on the task's open
                        ' connection. GO separators belong to query tools, not to SqlCommand, so
                        ' the script must be a single batch.
                        Using SQLcmd As New SqlCommand(CustomScripts, dbConnection)
                            ' 600 seconds for the whole batch, however many statements it
                            ' holds.
                            SQLcmd.CommandTimeout = 600
                            ' The row count is dropped, so a script that changes no rows and one
                            ' that changes many leave the same process log entry.
                            SQLcmd.ExecuteNonQuery()
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        DoAddLog(String.Format("Error on CustomScripts {0}{1}{2}", CustomScripts, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Error on CustomScripts {0}{1}{2}", CustomScripts, vbCrLf, ex.Message))
                    End Try

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Data_Excel) Then
                    ' For exports, CustomScripts is a query returning several result sets:
                    ' first the worksheet list, then one result set per sheet.
                    Dim CustomScripts As String = dra("CustomScripts").ToString
                    ' TaskDescription only labels the heading line and has no effect on the export
                    ' itself.
                    Dim TaskDescription As String = dra("TaskDescription").ToString

                    Try
                        ' {1} is the description and {2} the script, with a blank line between
                        ' the heading and the script text.
                        DoAddLog(String.Format("Executing Export Data (Excel): {1}...{0}{0}{2}", vbCrLf, TaskDescription, CustomScripts))
                        ' An adapter built from a string keeps the default 30-second timeout
                        ' on its own command. Replacing SelectCommand with cmdScript gives the
                        ' export query 600 seconds instead. Both carry the same text, and the
                        ' script runs once, on Fill.
                        Using sda As New SqlDataAdapter(CustomScripts, dbConnection)
                            ' A separate command carries the 600-second timeout, on the same open
                            ' connection the adapter was given.
                            Dim cmdScript As New SqlCommand
                            With cmdScript
                                .Connection = dbConnection
                                .CommandTimeout = 600
                                .CommandType = CommandType.Text
                                .CommandText = CustomScripts
                            End With
                            sda.SelectCommand = cmdScript

                            ' Fill with no table name gives the result sets the default names
                            ' Table, Table1, Table2 and so on. The worksheet loop then replaces
                            ' them with WorksheetList and the sheet names.
                            Dim dsData As New DataSet()
                            ' Fill loads every result set the script returns into dsData in
                            ' order, as Tables(0), Tables(1) and so on. The script must return
                            ' at least one result set, because Tables(0) is read below as the
                            ' worksheet list.
                            sda.Fill(dsData)

                            ' This default template path is used only when the worksheet list
                            ' has no rows. Otherwise each row replaces it with Export
                            ' Template\TemplateFileName under the startup folder.
                            Dim xlsTemplate As String = String.Format("{0}\{1}", Application.StartupPath, "Export Template\Generic Reports.DynamicSheets.template.xls")
                            Dim MaxCol As Integer = dsData.Tables.Count - 1
                            Dim rptExport As FlexCelReport = New FlexCelReport(True)
                            ' Stays empty when the worksheet list has no rows, and Run then
                            ' receives that empty name.
                            Dim xlsFilename As String = String.Empty

                            ' The first result set is the worksheet list, and each of its rows
                            ' needs ItemNo, SheetName, ExportToFileName and TemplateFileName.
                            ' It is registered under the name "WorksheetList", so the template
                            ' refers to the list by that name.
                            dsData.Tables(0).TableName = "WorksheetList"
                            rptExport.AddTable(dsData.Tables(0).TableName, dsData.Tables(0))
                            ' Each list row registers one data table. A list of three rows
                            ' registers three data tables as well as the list itself.
                            For Each dr As DataRow In dsData.Tables(0).Rows
                                ' ItemNo is the index of the result set that holds a sheet's
                                ' data. For a script that returns the list, then sales rows,
                                ' then stock rows, sales is ItemNo 1 and stock is ItemNo 2.
                                ' ItemNo 0 would rename the list table itself. Each data table
                                ' is renamed to its SheetName and registered under that name,
                                ' so the template's ranges bind by SheetName.
                                dsData.Tables(Convert.ToInt32(dr("ItemNo"))).TableName = dr("SheetName").ToString
                                ' Convert.ToInt32 accepts an integer column or numeric text. With
                                ' four result sets, ItemNo may be 1, 2 or 3. An ItemNo of 4, a
                                ' negative one, or a DBNull throws here and ends the export in the
                                ' Catch.
                                rptExport.AddTable(dr("SheetName").ToString, dsData.Tables(Convert.ToInt32(dr("ItemNo"))))
                                ' The file name and the template path are overwritten on every
                                ' row, so the last row's values are used for the whole
                                ' workbook. All rows of the list need to carry the same
                                ' ExportToFileName and TemplateFileName.
                                xlsFilename = dr("ExportToFileName").ToString
                                ' With TemplateFileName Sales.template.xls, the path becomes the
                                ' startup folder followed by \Export Template\Sales.template.xls.
                                xlsTemplate = String.Format("{0}\Export Template\{1}", Application.StartupPath, dr("TemplateFileName").ToString)
                            Next

                            ' The output name is logged between blank lines before the workbook is
                            ' written, so it appears even when Run fails.
                            DoAddLog(String.Format("Exporting to file...{0}{0}{1}{0}", vbCrLf, xlsFilename))

                            ' One Run writes one workbook containing every table registered
                            ' above. ExportToFileName is used as given, so a relative name
                            ' resolves against the process's current directory, not the
                            ' startup folder.
                            rptExport.Run(xlsTemplate, xlsFilename)
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' A failure anywhere in the export ends it at that point, including a
                        ' missing column in the worksheet list or an ItemNo beyond the last
                        ' result set. If that happens before Run, nothing is written.
                        DoAddLog(String.Format("Error on [Export Data] {0}{1}{2}", CustomScripts, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Error on [Export Data] {0}{1}{2}", CustomScripts, vbCrLf, ex.Message))
                    End Try

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Data_CSV) Then
                    ' The same script layout as the Excel export. The list additionally
                    ' carries CSVTextDelimiter, and TemplateFileName is not read.
                    Dim CustomScripts As String = dra("CustomScripts").ToString
                    ' Used only in the heading line below.
                    Dim TaskDescription As String = dra("TaskDescription").ToString

                    Try
                        ' The heading matches the Excel export, with (CSV) in place of (Excel).
                        DoAddLog(String.Format("Executing Export Data (CSV): {1}...{0}{0}{2}", vbCrLf, TaskDescription, CustomScripts))
                        Using sda As New SqlDataAdapter(CustomScripts, dbConnection)
                            Dim cmdScript As New SqlCommand
                            With cmdScript
                                .Connection = dbConnection
                                ' The same 600-second command swap as in the Excel branch, so the
                                ' export query gets ten minutes instead of the adapter's default.
                                .CommandTimeout = 600
                                .CommandType = CommandType.Text
                                .CommandText = CustomScripts
                            End With
                            sda.SelectCommand = cmdScript

                            Dim dsData As New DataSet()
                            ' Fill loads every result set. The first is again the worksheet list,
                            ' which is renamed WorksheetList below and then read back by that
                            ' name.
                            sda.Fill(dsData)

                            Dim xlsTemplate As String = String.Empty
                            Dim MaxCol As Integer = dsData.Tables.Count - 1
                            Dim rptExport As FlexCelReport = New FlexCelReport(True)
                            Dim xlsFilename As String = String.Empty
                            ' Comma is only the starting value. Each worksheet row replaces it
                            ' from its CSVTextDelimiter column, so that column must be present
                            ' in the list even when a comma is wanted.
                            Dim CSVTextDelimiter As String = ","

                            dsData.Tables(0).TableName = "WorksheetList"
                            ' Unlike the Excel export, every row here writes its own file,
                            ' using that row's file name and delimiter, one CSV per listed
                            ' result set. The whole loop sits in one Try, so an exception on
                            ' one row stops the rows after it, while files already written
                            ' stay on disk.
                            For Each dr As DataRow In dsData.Tables("WorksheetList").Rows
                                dsData.Tables(Convert.ToInt32(dr("ItemNo"))).TableName = dr("SheetName").ToString
                                ' One file per list row, so three rows write three CSV files. Two
                                ' rows with the same ExportToFileName target the same path.
                                xlsFilename = dr("ExportToFileName").ToString
                                ' Read as text with no fallback, so a DBNull becomes an empty
                                ' delimiter string, and that is what ExportToCSV receives.
                                CSVTextDelimiter = dr("CSVTextDelimiter").ToString

                                Dim ExportFoldername As String = String.Empty
                                ' Each file gets its own Exporting line before it is written, so
                                ' the log lists every CSV attempted up to the one that failed.
                                DoAddLog(String.Format("Exporting to file...{0}{0}{1}{0}", vbCrLf, xlsFilename))
                                ' ItemNo selects the result set to write, as in the Excel
                                ' branch: 1 is the second result set the script returned.
                                ExportToCSV(dsData.Tables(Convert.ToInt32(dr("ItemNo"))), CSVTextDelimiter, xlsFilename)
                            Next

                            ' Runs once after all the files, not between them.
                            Application.DoEvents()
                        End Using
                    Catch ex As Exception
                        ' As in the Excel branch, the whole script is logged with the error,
                        ' so the failing export can be identified from its text.
                        DoAddLog(String.Format("Error on [Export Data] {0}{1}{2}", CustomScripts, vbCrLf, ex.Message))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Error on [Export Data] {0}{1}{2}", CustomScripts, vbCrLf, ex.Message))
                    End Try

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Supplier) Then
                    ' Handed to the version check below, and written to both logs only when the
                    ' check returns False.
                    Dim ErrorMessage As String = String.Empty
                    ' Sync branches first check compatibility for the task's AcDBConnectionID.
                    ' When the check fails, no step runs, and ErrorMessage is logged with the
                    ' task type and both the subsidiary and parent database names.
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    ' When the check fails, none of the six supplier steps run and no
                    ' SmartSyncManager is built.
                    If isTaskTypeVersionCompatible Then
                        ' A fresh buffer for each task row, so errors from an earlier matched row
                        ' never carry into this one.
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ' All steps share one StringBuilder through SyncErrorLog.
                        ' DoAddErrorLogIfSyncError is called after every step, so each step's
                        ' errors reach the error log before the next step starts.
                        ssm.SyncErrorLog = sbMsg
                        ' Set once, before the first step, and kept for every step of this
                        ' task.
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' Steps run in a fixed order: terms, supplier groups, user-defined
                        ' groups and currency come before the supplier records, and
                        ' per-company supplier settings come last. A step that records errors
                        ' instead of throwing does not stop the later steps. A step that
                        ' throws ends the task in the outer handler.
                        ssm.DoSync_AcTerm()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcSupGroup()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcSupUDGroup()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcCurrency()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ' The supplier records step is fifth. Terms, supplier groups, user-defined
                        ' groups and currency have each run once before it, whether or not they
                        ' recorded errors.
                        ssm.DoSync_AcSupplier()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcSupCompanySetting()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ' Drops the reference only. The next task row builds a fresh manager.
                        ssm = Nothing
                    Else
                        ' The process log gets the bare message, without the task type and the two
                        ' database names that the error log entry adds.
                        DoAddLog(ErrorMessage)
                        ' Both database names are taken from the task row, so the error log
                        ' shows which subsidiary and parent pair failed the check.
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Customer) Then
                    Dim ErrorMessage As String = String.Empty
                    ' The customer sync is gated the same way, on the task row's AcDBConnectionID.
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' Customer sync order: terms, area, customer groups, salesman group
                        ' and salesmen, currency, member lookups and IN card packages all run
                        ' before DoSync_AcCustomer. Per-company settings and ship-to addresses
                        ' run after it. New lookups follow the same pattern and go before
                        ' DoSync_AcCustomer.
                        ssm.DoSync_AcTerm()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcArea()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcCusGroup()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcCusUDGroup()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcSalesmanGroup()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcSalesman()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcCurrency()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcMemberEthnic()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcMemberIncome()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcMemberOccupation()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcINCardPackage()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ' Customers sync only after every lookup above has had its turn.
                        ' Company settings and ship-to addresses follow, in that order.
                        ssm.DoSync_AcCustomer()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcCusCompanySetting()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ' Ship-to addresses are the last of the fourteen customer steps.
                        ssm.DoSync_AcCusShipToAddress()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' Stock sync labels each step with the task type followed by " - Stock
                        ' Brand" and so on, so the error log shows which part failed. The
                        ' other sync branches log every step under the bare task type.
                        ssm.DoSync_AcStockBrand()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Brand"), currDatabaseName)

                        ssm.DoSync_AcStockGroup()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Group"), currDatabaseName)

                        ssm.DoSync_AcStockCategory()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Category"), currDatabaseName)

                        ssm.DoSync_AcStockColor()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Color"), currDatabaseName)

                        ssm.DoSync_AcStockSize()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Size"), currDatabaseName)

                        ' The three user-defined group steps run in number order, 1, 2 and 3, each
                        ' logged under its own label.
                        ssm.DoSync_AcStockUDGroup1()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock UD Group 1"), currDatabaseName)

                        ssm.DoSync_AcStockUDGroup2()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock UD Group 2"), currDatabaseName)

                        ssm.DoSync_AcStockUDGroup3()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock UD Group 3"), currDatabaseName)

                        ' UOM, GL posting, per-company stock settings and barcodes run after
                        ' all the grouping lookups above.
                        ssm.DoSync_AcStockUOM()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock UOM"), currDatabaseName)

                        ssm.DoSync_AcStockGLPosting()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock GL Posting"), currDatabaseName)

                        ssm.DoSync_AcStockCompany()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Company"), currDatabaseName)

                        ssm.DoSync_AcStockBarcode()
                        ' This step's label is Stock Multi-Barcode, not Stock Barcode, so that is
                        ' the text to search for in the error log. It is the twelfth and last
                        ' stock step.
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, String.Format("{0} - {1}", TaskType, "Stock Multi-Barcode"), currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_BOM) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    ' The single-step syncs below keep the same version check, shared error
                    ' buffer and per-step logging as the multi-step ones.
                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' A single step. The stock master steps are not run first here, because
                        ' they belong to the Sync_Stock task.
                        ssm.DoSync_AcStockBOM()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_Supplier) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ssm.DoSync_AcStockSupplierAs()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_Matrix) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ssm.DoSync_AcStockMatrix()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Stock_Image) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ssm.DoSync_AcStockPOSImage()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_POS_Purchase_History_Source) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ssm.DoSync_AcPOSPurchaseHistorySource()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Account) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' Account sync order: departments and jobs first, then the chart, then
                        ' the fixed-asset and stock links, then the account-only company
                        ' settings.
                        ssm.DoSync_AcAccountDepartment()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcAccountJob()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcAccountChart()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcAccountFixedAssetLink()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm.DoSync_AcAccountStockLink()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ' The account-only company system settings step is the sixth and last of
                        ' the account steps.
                        ssm.DoSync_AcCompanySystemSetting_AccountOnly()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Norneno_Sales_Data_Interface) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    ' The data-interface tasks also pass the version check before running,
                    ' like the Sync_ branches.
                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' No connection argument is passed. dbConnection stays open but is not
                        ' handed to this call, and Finally closes it afterwards.
                        ssm.DoProcess_Norneno_Sales_Data_Interface()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Norneno_Inventory_Snapshot_Data_Interface) Then
                    Dim ErrorMessage As String = String.Empty
                    Dim isTaskTypeVersionCompatible As Boolean = IsSyncTaskTypeVersionCompatible(dra("AcDBConnectionID").ToString, ErrorMessage)

                    If isTaskTypeVersionCompatible Then
                        Dim sbMsg As New System.Text.StringBuilder
                        Dim ssm As New SmartSyncManager(dra)
                        ssm.pbarMaster = pbarMaster
                        ssm.lblProgress = lblProgress
                        ssm.SyncErrorLog = sbMsg
                        ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                        ' Set up exactly like the sales data interface above, including the
                        ' version check and the shared buffer.
                        ssm.DoProcess_Norneno_Inventory_Snapshot_Data_Interface()
                        DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                        ssm = Nothing
                    Else
                        DoAddLog(ErrorMessage)
                        DoAddErrorLog(String.Format("{0}{1}Task Type: {2}{1}Subsidiary Database: {3}{1}Parent Database: {4}", ErrorMessage, vbCrLf, TaskType, dra("DBDatabaseName").ToString, dra("ParentDBDatabaseName").ToString))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_AGENT) Then
                    ' The SQLACC branches skip the version check used by the Sync_ branches,
                    ' and they are not given dbConnection.
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' One step only. The customer upload, cash-sales and customer-invoice chains
                    ' further down repeat this agent upload as the first step of their own
                    ' sequences.
                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_AREA) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Area upload on its own. The chains below run it second, after agents.
                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CURRENCY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Currency upload on its own. In the chains it runs fifth, after term.
                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_TERM) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Term upload on its own. In the chains it runs fourth, between company
                    ' category and currency.
                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_PROJECT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Project upload on its own. The cash-sales and invoice chains run it after
                    ' their six customer steps, and the stock transfer chains run it first.
                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_COMPANY_CATEGORY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Company category upload on its own. The chains run it third.
                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_COMPANY_CATEGORY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Company category download on its own. Both customer download tasks below
                    ' repeat it as their first step.
                    ssm.DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Downloading customers first downloads company categories, then the
                    ' customers, logging errors after each step.
                    ssm.DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' Runs even when the category step recorded errors, since nothing between the
                    ' two calls looks at the buffer's content. Only a thrown exception would stop
                    ' it.
                    ssm.DoProcess_SQLACC_DOWNLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The custom customer download keeps the same order: company categories
                    ' first, then the custom customer step.
                    ssm.DoProcess_SQLACC_DOWNLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The custom customer step takes the place of
                    ' DoProcess_SQLACC_DOWNLOAD_CUSTOMER. This branch does not run both.
                    ssm.DoProcess_SQLACC_DOWNLOAD_CUSTOMER_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Uploading customers first uploads agent, area, company category, term
                    ' and currency, in that order, then the customers.
                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    ' Errors from the agent upload reach the error log before the area upload
                    ' starts. All six steps share one buffer and one label.
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The sixth and last step here. The same six steps open the cash-sales and
                    ' customer-invoice chains below.
                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES) Then
                    '------------------------------------------------------------------------------
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER)
                    '   - DoProcess_SQLACC_UPLOAD_AGENT
                    '   - DoProcess_SQLACC_UPLOAD_AREA
                    '   - DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY
                    '   - DoProcess_SQLACC_UPLOAD_TERM
                    '   - DoProcess_SQLACC_UPLOAD_CURRENCY
                    '   - DoProcess_SQLACC_UPLOAD_CUSTOMER
                    '
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE)
                    '   - DoProcess_SQLACC_UPLOAD_PROJECT()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    '   - DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK()
                    '
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES)
                    '   - DoProcess_SQLACC_UPLOAD_CASH_SALES()
                    'NOTE:
                    'All customer will be search to "Cash Sales Customer" as replacement of Walk-In-Customer###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The whole customer upload chain is repeated here, so this task does not
                    ' rely on a separate customer upload having run first.
                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The project upload and the stock group, tariff and stock downloads run
                    ' after the customers. The cash-sales upload comes last, once all of them
                    ' have had their turn.
                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' Stock groups, tariffs and stock are downloaded in that order, the same order
                    ' the SQLACC_DOWNLOAD_STOCK task uses.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The eleventh and last step. Cash sales are uploaded only after the ten steps
                    ' above have each run, whatever errors they recorded.
                    ssm.DoProcess_SQLACC_UPLOAD_CASH_SALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01) Then
                    '------------------------------------------------------------------------------
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER)
                    '   - DoProcess_SQLACC_UPLOAD_AGENT
                    '   - DoProcess_SQLACC_UPLOAD_AREA
                    '   - DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY
                    '   - DoProcess_SQLACC_UPLOAD_TERM
                    '   - DoProcess_SQLACC_UPLOAD_CURRENCY
                    '   - DoProcess_SQLACC_UPLOAD_CUSTOMER
                    '
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE)
                    '   - DoProcess_SQLACC_UPLOAD_PROJECT()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    '   - DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    '   - DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01()
                    '
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01)
                    '   - DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01()
                    'NOTE:
                    'All customer will be search to "Cash Sales Customer" as replacement of Walk-In-Customer###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Same chain as the standard cash-sales task, with the custom stock
                    ' download and the custom cash-sales upload as the last two steps.
                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The project upload is seventh, as in the standard chain.
                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)


                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The custom stock download must precede the custom cash-sales upload that
                    ' follows it.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The eleventh and last step. This custom upload follows the custom stock
                    ' download instead of DoProcess_SQLACC_DOWNLOAD_STOCK.
                    ssm.DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CASH_SALES_CUSTOM_01) Then
                    '------------------------------------------------------------------------------
                    'NOTE:
                    'All customer will be search to "Cash Sales Customer" as replacement of Walk-In-Customer###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Auto

                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CASH_SALES_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE) Then
                    '------------------------------------------------------------------------------
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER)
                    '   - DoProcess_SQLACC_UPLOAD_AGENT
                    '   - DoProcess_SQLACC_UPLOAD_AREA
                    '   - DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY
                    '   - DoProcess_SQLACC_UPLOAD_TERM
                    '   - DoProcess_SQLACC_UPLOAD_CURRENCY
                    '   - DoProcess_SQLACC_UPLOAD_CUSTOMER
                    '
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE)
                    '   - DoProcess_SQLACC_UPLOAD_PROJECT()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    '   - DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK()
                    '
                    'NOTE:
                    'All customer will be search to "Cash Sales Customer" as replacement of Walk-In-Customer###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The customer invoice upload runs the same prerequisite chain as cash
                    ' sales: the customer side first, then project and the stock master data,
                    ' then the invoices.
                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)


                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The standard stock download is used here. The custom invoice task below uses
                    ' the custom one in its place.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The invoice upload is the eleventh step, after the same ten steps the
                    ' standard cash-sales chain runs.
                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01) Then
                    '------------------------------------------------------------------------------
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER)
                    '   - DoProcess_SQLACC_UPLOAD_AGENT
                    '   - DoProcess_SQLACC_UPLOAD_AREA
                    '   - DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY
                    '   - DoProcess_SQLACC_UPLOAD_TERM
                    '   - DoProcess_SQLACC_UPLOAD_CURRENCY
                    '   - DoProcess_SQLACC_UPLOAD_CUSTOMER
                    '
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_CUSTOMER_INVOICE)
                    '   - DoProcess_SQLACC_UPLOAD_PROJECT()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    '   - DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    '   - DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01()
                    '
                    'NOTE:
                    'All customer will be search to "Cash Sales Customer" as replacement of Walk-In-Customer###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The custom invoice chain differs from the standard one only in its last
                    ' two steps, which use the custom stock download and invoice upload.
                    ssm.DoProcess_SQLACC_UPLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_COMPANY_CATEGORY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)


                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The last of eleven steps, after the custom stock download.
                    ssm.DoProcess_SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER) Then
                    '------------------------------------------------------------------------------
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER)
                    '   - DoProcess_SQLACC_UPLOAD_PROJECT()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    '   - DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK()
                    '   - DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER()
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Stock transfers need no customer steps. The project and the stock master
                    ' data run first, then the transfer upload.
                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The fifth and last step. Transfers are uploaded after the project upload and
                    ' the three stock downloads.
                    ssm.DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01) Then
                    '------------------------------------------------------------------------------
                    'SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01)
                    '   - DoProcess_SQLACC_UPLOAD_PROJECT()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    '   - DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    '   - DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    '   - DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01()
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Same order as the standard transfer, with the custom stock download and
                    ' transfer upload.
                    ssm.DoProcess_SQLACC_UPLOAD_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The custom transfer upload, last of five steps, after the custom stock
                    ' download.
                    ssm.DoProcess_SQLACC_UPLOAD_STOCK_TRANSFER_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_AGENT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Agent download on its own. No chain in this method includes it.
                    ssm.DoProcess_SQLACC_DOWNLOAD_AGENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_AREA) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Area download, called only from this branch.
                    ssm.DoProcess_SQLACC_DOWNLOAD_AREA()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_CURRENCY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Currency download, called only from this branch.
                    ssm.DoProcess_SQLACC_DOWNLOAD_CURRENCY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_TERM) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Term download, called only from this branch.
                    ssm.DoProcess_SQLACC_DOWNLOAD_TERM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_TARIFF) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Tariff download on its own. The stock download chains also run it second,
                    ' after stock groups.
                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Stock group download on its own. Every stock download chain below starts
                    ' with it.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The GL-post form of the stock group download. It runs alone and is part of
                    ' no chain here.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP_AS_GLPOST()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The stock group, tariff and stock downloads run before transfers are
                    ' downloaded as receives.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_TRANSFER_AS_RECEIVE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Stock groups and tariffs are downloaded before the stock items, in this
                    ' order.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_CUSTOM_01) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Same order as the standard stock download, ending in the custom stock
                    ' step.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The three stock master steps run before the custom balance download,
                    ' which comes last.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_GROUP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_TARIFF()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' The fourth and last step. This balance download follows the custom stock
                    ' step, not the standard one.
                    ssm.DoProcess_SQLACC_DOWNLOAD_STOCK_BALANCE_CUSTOM_01()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPPE2GO_Upload_New_Price_Products) Then
                    '------------------------------------------------------------------------------
                    'Upload new price products to SHOPPE2GO MarketPlace by Excel file###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' No connection and no process log are handed over. The buffer is read once,
                    ' after the single step.
                    ssm.DoProcess_SHOPPE2GO_Upload_New_Price_Products()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPPE2GO_Upload_Products_Quantity_From_Excel) Then
                    '------------------------------------------------------------------------------
                    'Update products quantity to SHOPPE2GO MarketPlace by Excel File ###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ' mmProcessLog is handed over only in the branches that set it, so only
                    ' those managers hold this control's process log.
                    ssm.mmProcessLog = mmProcessLog
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' This upload is given mmProcessLog. The new-price upload above is not.
                    ssm.DoProcess_SHOPPE2GO_Upload_Products_Quantity_From_Excel()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BILLX_Upload_New_Price_Products) Then
                    '------------------------------------------------------------------------------
                    'Upload new price products to BILLX MarketPlace by Excel file###################################
                    '------------------------------------------------------------------------------
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Set up like the SHOPPE2GO new-price upload, without a process log.
                    ssm.DoProcess_BILLX_Upload_New_Price_Products()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' There are 14 WMSBCS_EXP_ and 16 WMSBCS_IMP_ task types. Each is one step
                    ' with the progress controls and the error buffer, but no process log and no
                    ' connection argument.
                    ssm.DoProcess_WMSBCS_EXP_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_LOCATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_LOCATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_STOCK) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_STOCK_FULL) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The full stock export is its own task type, separate from WMSBCS_EXP_STOCK
                    ' above. Neither branch calls the other.
                    ssm.DoProcess_WMSBCS_EXP_STOCK_FULL()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_PURCHASE_ORDER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_ORDER_VOID) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' Voided purchase orders are exported by their own task, separate from the
                    ' purchase order export above.
                    ssm.DoProcess_WMSBCS_EXP_PURCHASE_ORDER_VOID()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_STOCK_TRANSIT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_STOCK_TRANSIT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_PURCHASE_REQUISITION_VOID) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_PURCHASE_REQUISITION_VOID()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_SALES_ORDER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_SALES_ORDER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_SALES_ORDER_VOID) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_SALES_ORDER_VOID()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_CUSTOMER_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_CUSTOMER_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_EXP_CUSTOMER_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_EXP_CUSTOMER_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_CUSTOMER_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INTERCO) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_CUSTOMER_DO_INTERCO()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_DO_INV) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_CUSTOMER_DO_INV()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_ADJUSTMENT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_STOCK_ADJUSTMENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TAKE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_STOCK_TAKE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_IBTC) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The three stock transfer imports, IBTC, ZALVENIX and WLT, are separate task
                    ' types, each calling its own method.
                    ssm.DoProcess_WMSBCS_IMP_STOCK_TRANSFER_IBTC()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSFER_WLT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_STOCK_TRANSFER_WLT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_IBTC) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The three stock transit imports are split by suffix in the same way.
                    ssm.DoProcess_WMSBCS_IMP_STOCK_TRANSIT_IBTC()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_PR) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_STOCK_TRANSIT_PR()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_STOCK_TRANSIT_ZALVENIX()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_SUPPLIER_GRN()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_GRTN_RTS) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_SUPPLIER_GRTN_RTS()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_PR_ORP) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_SUPPLIER_PR_ORP()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The interco imports are separate task types from the plain supplier GRN and
                    ' customer invoice imports.
                    ssm.DoProcess_WMSBCS_IMP_SUPPLIER_GRN_ZALVENIX_INTERCO()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_WMSBCS_IMP_CUSTOMER_INV_ZALVENIX_INTERCO()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Lazada_Products_To_Excel) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' The row's CustomScripts is passed to the manager rather than run here,
                    ' together with the open connection.
                    Dim CustomScripts As String = dra("CustomScripts").ToString
                    Dim errorMsg As String = ssm.DoProcess_Export_Lazada_Products_To_Excel(CustomScripts, dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Export Lazada Product to Excel]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to export product for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Export_Shopee_Products_To_Excel) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim CustomScripts As String = dra("CustomScripts").ToString
                    ' The Shopee export takes the same two arguments, in the same order, as the
                    ' Lazada one.
                    Dim errorMsg As String = ssm.DoProcess_Export_Shopee_Products_To_Excel(CustomScripts, dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Export Shopee Product to Excel]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to export product for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Lazada_Quantity_From_Excel) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' The Excel quantity syncs get only the open connection, with no progress
                    ' controls.
                    Dim errorMsg As String = ssm.DoProcess_Sync_Lazada_Quantity_From_Excel(dbConnection)
                    ' As with the other string-returning calls, an empty or Nothing result counts
                    ' as success.
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Lazada Quantity by Excel]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity by excel for Lazada Store: {0}{1}", vbCrLf, errorMsg))
                    End If


                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_Shopee_Quantity_From_Excel) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' Matches the Lazada Excel quantity sync: the open connection goes in and
                    ' error text comes out.
                    Dim errorMsg As String = ssm.DoProcess_Sync_Shopee_Quantity_From_Excel(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Shopee Quantity by Excel]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity by excel for Shopee Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Send_Scheduled_Emails) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ' The scheduled email and WhatsApp tasks also receive the process log,
                    ' alongside the progress controls and the error buffer.
                    ssm.mmProcessLog = mmProcessLog
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' One call sends the scheduled emails. Whatever the manager puts in the buffer
                    ' is logged once, after it returns.
                    ssm.DoProcess_Send_Scheduled_Emails()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Send_Scheduled_WhatsApp) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.mmProcessLog = mmProcessLog
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_Send_Scheduled_Whatsapp()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_O2OEcom_Products) Then
                    ' The three O2OEcom branches pass only the row and the open connection, with
                    ' no progress controls.
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Download_O2OEcom_Products(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download O2O Ecommerce Products]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for O2O Ecommerce Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_O2OEcom_Orders) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Download_O2OEcom_Orders(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download O2O Ecommerce Orders]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for O2O Ecommerce Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_O2OEcom_CusInvoice) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Generate_O2OEcom_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate O2O Ecommerce Customer Invoice]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for O2O Ecommerce Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_IMPORT_STOCK) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ' mmProcessLog is set before the call, like the trigger method, so it is
                    ' in place when the process starts.
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_LANRONEX_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_IMPORT_STOCK_FULL) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' The full stock import is its own task type, separate from the plain one
                    ' above. LANRONEX has five task types in all, each run on its own.
                    ssm.DoProcess_LANRONEX_IMPORT_STOCK_FULL()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_LANRONEX_IMPORT_INVENTORY_AS_STOCK_TAKE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_EXPORT_POS_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' The task type is POS sales, and the method called is the POS cash-sales
                    ' export. The confirm task below is separate and is not run from here.
                    ssm.DoProcess_LANRONEX_EXPORT_POS_CASH_SALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.LANRONEX_EXPORT_POS_SALES_CONFIRM) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_LANRONEX_EXPORT_POS_CASH_SALES_CONFIRM()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.VALTERIA_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Customer invoice import. The VALTERIA credit and debit note imports are
                    ' separate tasks, placed further down the chain after the ALROVIK tasks.
                    ssm.DoProcess_VALTERIA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.CA_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_CA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.CA_IMPORT_CUS_REFUND_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_CA_IMPORT_CUS_REFUND_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_LOCATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' The DALLETOR imports are seven separate task types: location, customer,
                    ' supplier, stock, stock hierarchy and two cash-sales sources. No task here
                    ' runs them together, so master data and sales imports happen only in the
                    ' order their rows are run.
                    ssm.DoProcess_DALLETOR_IMPORT_LOCATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_DALLETOR_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_DALLETOR_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_STOCK) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_DALLETOR_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_STOCK_HIERARCHY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_DALLETOR_IMPORT_STOCK_HIERARCHY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_CASH_SALES_IVENDPOS) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_DALLETOR_IMPORT_CASH_SALES_IVENDPOS()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DALLETOR_IMPORT_CASH_SALES_SHOPIFY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_DALLETOR_IMPORT_CASH_SALES_SHOPIFY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.QUAVILOR_OMS_SH_SEND_QUANTITY) Then
                    ' The two QUAVILOR tasks are handed to helpers in this class, which
                    ' receive the row, the task type, the database name and the open
                    ' connection.
                    SmartSyncManagerDo_QuavilorOMS_SH_SendQuantity(dra, TaskType, currDatabaseName, dbConnection)

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.QUAVILOR_OMS_SH_RECEIVE_POS_TOKEN) Then
                    ' Nothing is read back from either helper, so these two branches write no
                    ' error lines of their own. An exception thrown from a helper still reaches
                    ' the outer Catch.
                    SmartSyncManagerDo_QuavilorOMS_SH_ReceivePOSToken(dra, TaskType, currDatabaseName, dbConnection)

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BI_ETL_PROJECT) Then
                    Dim CustomScripts As String = dra("CustomScripts").ToString
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' CustomScripts is copied from the row onto the manager before DoProcess,
                    ' so it is in place when the ETL process starts.
                    ssm.CustomScripts = CustomScripts

                    ' The ETL step gets the process log, the progress controls, the buffer and the
                    ' script text, but no connection argument.
                    ssm.DoProcess_BI_ETL_PROJECT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Refresh_TikTok_AccessToken) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' Token refresh gets no progress controls. The product, order and quantity
                    ' branches below do, and invoice generation does not.
                    Dim errorMsg As String = ssm.DoProcess_Refresh_TikTok_AccessToken(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh TikTok Access Token]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for TikTok Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_TikTok_Products) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Download_TikTok_Products(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download TikTok Products]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for TikTok Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Download_TikTok_Orders) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Download_TikTok_Orders(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download TikTok Orders]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for TikTok Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Sync_TikTok_Quantity) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Sync_TikTok_Quantity(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync TikTok Quantity]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for TikTok Store: {0}{1}", vbCrLf, errorMsg))
                    End If

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Generate_TikTok_CusInvoice) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Generate_TikTok_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate TikTok Customer Invoice]: {0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for TikTok Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_Mark_Sold) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' RFID tasks run one step each and get progress controls, but no process
                    ' log.
                    ssm.DoProcess_RFID_ANTZ_POST_MARK_SOLD()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_Sales_Return) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_RFID_ANTZ_POST_SALES_RETURN()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACCOMPANY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Each BRAVATOR task runs one step and logs under its own task type. There
                    ' is no task here that runs them all together.
                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACCOMPANY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACLOCATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' The MYWAVE_POWERBI_FINANCE_ group has nine task types, from ACCOMPANY to
                    ' ACACCOUNTJOB. Each is set up identically, with the process log.
                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACLOCATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTDEPARTMENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACFISCALYEAR) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALYEAR()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACFISCALMONTH) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACFISCALMONTH()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTCHART()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTTYPE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTSPECIALTYPE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_MYWAVE_POWERBI_FINANCE_ACACCOUNTJOB()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_ECOM_Order) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ' The ECOM and DIST order posts are the third and fourth RFID tasks. They sit
                    ' after the MYWAVE branches but are set up like the first two, without the
                    ' process log.
                    ssm.DoProcess_RFID_ANTZ_POST_ECOM_ORDER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RFID_Antz_Post_DIST_Order) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual

                    ssm.DoProcess_RFID_ANTZ_POST_DIST_ORDER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_UPLOAD_POS_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' The ALROVIK tasks get the process log as well as the progress controls and
                    ' the buffer.
                    ssm.DoProcess_ALROVIK_UPLOAD_POS_SALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_IMPORT_STOCK) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_ALROVIK_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_MASTER_INTEGRATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' The five ALROVIK stock integrations (master, balance, cost, movement and
                    ' price) are separate tasks, and none of them runs another first.
                    ssm.DoProcess_ALROVIK_STOCK_MASTER_INTEGRATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_BALANCE_INTEGRATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_ALROVIK_STOCK_BALANCE_INTEGRATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_COST_INTEGRATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_ALROVIK_STOCK_COST_INTEGRATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_MOVEMENT_INTEGRATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_ALROVIK_STOCK_MOVEMENT_INTEGRATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_STOCK_PRICE_INTEGRATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_ALROVIK_STOCK_PRICE_INTEGRATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_DOCUMENTS_SUBMIT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Submitting documents and fetching the submission result are separate
                    ' tasks. Nothing in this branch runs the fetch after a submit.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_SUBMIT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_DOCUMENTS_GET_SUBMISSION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_DOCUMENTS_GET_SUBMISSION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_COMPANY) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Company TIN validation on its own. EINVOICE_TIN_VALIDATION_ALL below runs
                    ' this one last.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_LOCATION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Customer TIN validation on its own. The ALL task runs it first.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_TIN_VALIDATION_ALL) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Runs all four TIN validations in the order customer, supplier, location,
                    ' company, with errors logged after each one. The single-entity tasks
                    ' above each run just one of them.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_LOCATION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ' Company comes fourth and last. An exception from any earlier validation ends
                    ' the task before it runs.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_TIN_VALIDATION_COMPANY()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Each e-invoice email task covers one document type and runs a single
                    ' step.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ' Credit notes are emailed by their own task. With invoice, debit note, refund
                    ' note, adjustment, receipt and cash sales, that makes seven separate email
                    ' tasks.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_REFUND_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_ADJUSTMENT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CUSTOMER_RECEIPT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CUSTOMER_RECEIPT()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_EMAIL_CASH_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog

                    ssm.DoProcess_SmartEInvoice_EINVOICE_EMAIL_CASH_SALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)

                    ssm = Nothing

                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_UPLOAD_POINT_REDEMPTION) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_ALROVIK_UPLOAD_POINT_REDEMPTION()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.ALROVIK_REQUEST_SALES_RECON) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' The last of the nine ALROVIK tasks. This one and the point redemption upload
                    ' sit apart from the other seven, after the e-invoice branches.
                    ssm.DoProcess_ALROVIK_REQUEST_SALES_RECON()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.VALTERIA_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' The credit note import, a separate task from the VALTERIA invoice import
                    ' earlier in the chain.
                    ssm.DoProcess_VALTERIA_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.VALTERIA_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_VALTERIA_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Update_Stock_Company_Quantity_Minimum_Level) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' The minimum-level update takes the open connection and returns error text.
                    ' No progress controls are given.
                    Dim errorMsg As String = ssm.DoProcess_Update_Stock_Company_Quantity_Minimum_Level(dbConnection)
                    If errorMsg <> String.Empty Then
                        ' Unlike most string-returning branches above, this heading has no colon
                        ' before the line break. The Shopify and approval email headings below
                        ' have none either.
                        DoAddLog(String.Format("Error on [Update Stock Company Quantity Minimum Level]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to update stock company quantity minimum level: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.XILNEX_DOWNLOAD_ALL_LOCATION) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.mmProcessLog = mmProcessLog
                    ' The Xilnex downloads return "True" or "False" rather than an error text.
                    If ssm.DoProcess_Download_Xilnext_Locations(dbConnection) = CStr(False) Then
                        ' CStr(False) is the text False, so only a return equal to False reaches
                        ' this line. True, an empty string or any other text counts as success and
                        ' writes nothing.
                        DoAddLog("Error on [Download Xilnex Locations]")
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        ' There is no returned text to log, so both logs carry only the fixed
                        ' wording for this failure.
                        DoAddErrorLog("Failed to download locations for Xilnex Store")
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.XILNEX_SYNC_CASHSALES) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.mmProcessLog = mmProcessLog
                    ' The Xilnex downloads return "True" or "False" rather than an error text.
                    If ssm.DoProcess_Download_Xilnext_Sales(dbConnection) = CStr(False) Then
                        ' The task type says sync cash sales, while the method called is the sales
                        ' download, checked against False in the same way.
                        DoAddLog("Error on [Sync Xilnex Cash Sales]")
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog("Failed to download sales for Xilnex Store")
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRIDADOR_IMPORT_CUS_CASH_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_Bridador_IMPORT_CUS_CASHSALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_REPLENISH_DOCUMENT) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' The step receives the open connection. Any value it returns is not read, so
                    ' its errors reach the log only through the buffer or by throwing.
                    ssm.DoProcess_Auto_Replenish_Document(dbConnection)
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_STOCK) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_DORVITIA_IMPORT_STOCK()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_DORVITIA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_DORVITIA_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.DORVITIA_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_DORVITIA_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_APPROVAL_CUT_OFF) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' Auto approval cut-off also receives the open connection, and any value it
                    ' returns is not read either.
                    ssm.DoProcess_Auto_Approval_Cut_Off(dbConnection)
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' MELDARIA covers customer invoices, credit notes and debit notes, and the
                    ' same three for suppliers, each as its own task.
                    ssm.DoProcess_MELDARIA_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELDARIA_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELDARIA_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_SUP_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELDARIA_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELDARIA_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELDARIA_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELDARIA_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WELVIZO_IMPORT_CUS_CASH_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' WELVIZO has three import tasks here: cash sales, invoices and credit notes.
                    ssm.DoProcess_WELVIZO_IMPORT_CUS_CASHSALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WELVIZO_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_WELVIZO_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.WELVIZO_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_WELVIZO_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' Six BRAVATEC tasks: invoices, credit notes and debit notes for customers and
                    ' for suppliers. No customer or supplier master import is among them.
                    ssm.DoProcess_BRAVATEC_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVATEC_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVATEC_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_SUP_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVATEC_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVATEC_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVATEC_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVATEC_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' SYLANOR adds customer and supplier master imports to its six document
                    ' imports. The master tasks are separate rows and are not run before the
                    ' document imports here.
                    ssm.DoProcess_SYLANOR_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUP_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SYLANOR_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_SYLANOR_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EVVALOR_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' The only EVVALOR task in the chain, a customer debit note import.
                    ssm.DoProcess_EVVALOR_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' BRAVETOR has the same eight imports as SYLANOR: the customer and supplier
                    ' masters plus three document types for each side.
                    ssm.DoProcess_BRAVETOR_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUP_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.BRAVETOR_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_BRAVETOR_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.FENNEVEX_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' FENNEVEX has only the three customer document imports.
                    ssm.DoProcess_FENNEVEX_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.FENNEVEX_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_FENNEVEX_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.FENNEVEX_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_FENNEVEX_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' MELMERIO has nine imports: the eight SYLANOR has, plus customer cash sales.
                    ssm.DoProcess_MELMERIO_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_CASH_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_CUS_CASH_SALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUP_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.MELMERIO_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_MELMERIO_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.AUTO_VOID_ALL_EXPIRED_PO) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' Voiding expired purchase orders takes no connection argument, unlike the
                    ' replenish and approval cut-off steps above.
                    ssm.DoProcess_Void_All_Expired_Purchase_Order()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.EINVOICE_CONSOLIDATE_GENERATE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' Consolidated e-invoice generation is its own task. This branch does not run
                    ' the submit task after it.
                    ssm.DoProcess_SmartEInvoice_EINVOICE_CONSOLIDATE_GENERATE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.PROCESS_SCHEDULED_STOCK_PRICE_UPDATER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' The price updater receives the open connection, as does the promotion sweep
                    ' further down.
                    ssm.DoProcess_Stock_Price_Updater_Schedule(dbConnection)
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_CASH_SALES) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' RENDATIX has nine import tasks. This cash-sales one sits apart from the
                    ' other eight, which follow the promotion sweep branch.
                    ssm.DoProcess_RENDATIX_IMPORT_CUS_CASHSALES()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.PROCESS_PROMOTION_PRICE_IMPACT_SWEEP) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ' The sweep receives the open connection. As elsewhere, any value it returns
                    ' is not read.
                    ssm.DoProcess_Promotion_Price_Impact_Sweep(dbConnection)
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUSTOMER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_CUSTOMER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_CUS_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_CUS_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_CUS_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_CUS_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUPPLIER) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_SUPPLIER()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUP_INVOICE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_SUP_INVOICE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUP_CREDIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_SUP_CREDIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.RENDATIX_IMPORT_SUP_DEBIT_NOTE) Then
                    Dim sbMsg As New System.Text.StringBuilder
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.SyncErrorLog = sbMsg
                    ssm.MySyncTriggerMethod = SmartSyncBase.SyncTriggerMethodEnum.Manual
                    ssm.mmProcessLog = mmProcessLog
                    ssm.DoProcess_RENDATIX_IMPORT_SUP_DEBIT_NOTE()
                    DoAddErrorLogIfSyncError(ssm.SyncErrorLog, TaskType, currDatabaseName)
                    ssm = Nothing
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_REFRESH_ACCESS_TOKEN) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ' Shopify token refresh: the open connection goes in, error text comes out,
                    ' and no progress controls are given.
                    Dim errorMsg As String = ssm.DoProcess_Refresh_Shopify_AccessToken(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Refresh Shopify Access Token]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to refresh access token for Shopify Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_DOWNLOAD_PRODUCTS) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ' Products, orders and quantity sync get the progress controls. Token refresh
                    ' and invoice generation do not.
                    Dim errorMsg As String = ssm.DoProcess_Download_Shopify_Products(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopify Products]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download products for Shopify Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_DOWNLOAD_ORDERS) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Download_Shopify_Orders(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Download Shopify Orders]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to download orders for Shopify Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_SYNC_QUANTITY) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    Dim errorMsg As String = ssm.DoProcess_Sync_Shopify_Quantity(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Sync Shopify Quantity]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to sync quantity for Shopify Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.SHOPIFY_GENERATE_CUS_INVOICE) Then
                    Dim ssm As New SmartSyncManager(dra)
                    Dim errorMsg As String = ssm.DoProcess_Generate_Shopify_CusInvoice(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Generate Shopify Customer Invoice]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to generate customer invoice for Shopify Store: {0}{1}", vbCrLf, errorMsg))
                    End If
                ElseIf TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.APPROVAL_EMAIL) Then
                    Dim ssm As New SmartSyncManager(dra)
                    ssm.pbarMaster = pbarMaster
                    ssm.lblProgress = lblProgress
                    ssm.mmProcessLog = mmProcessLog
                    ' Approval emails get the process log as well as the progress controls, and
                    ' still return error text for the check below.
                    Dim errorMsg As String = ssm.DoProcess_Approval_Email(dbConnection)
                    If errorMsg <> String.Empty Then
                        DoAddLog(String.Format("Error on [Approval Email]{0}{1}", vbCrLf, errorMsg))
                        DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                        DoAddErrorLog(String.Format("Failed to send approval emails: {0}{1}", vbCrLf, errorMsg))
                    End If
                End If 'If TaskType = SmartLib.SystemTaskTypeToString(SmartLib.SystemTaskType.Post_Pending_Cash_Sales) Then

            Catch ex As Exception
                ' Only exceptions that no branch catches reach this handler: a failed Open, a
                ' column the task row lacks, or anything thrown out of a SmartSyncManager
                ' call. Such a throw ends the whole task, so the remaining steps of a
                ' multi-step chain below do not run. The Finally block still logs the end and
                ' stamps the row.
                DoAddLog(String.Format("Task: {0} error: {1}", TaskType, ex.Message))
                ' Only ex.Message is written. The stack trace and any inner exception appear in
                ' neither log.
                DoAddErrorLog(String.Format("Database: {0}", currDatabaseName))
                DoAddErrorLog(String.Format("Task: {0} error: {1}", TaskType, ex.Message))
            Finally
                ' Elapsed time is measured from the Now() taken just before the connection was
                ' created, so it covers opening, every step and the logging. TimeSpan.Hours is
                ' the hour component only, 0 to 23. A run of 1 h 2 min 5 s shows 01:02:05, and
                ' a run of 26 h 0 min 0 s shows 02:00:00 because the day part is not printed.
                ElapsedTime = Now.Subtract(FromDateTime)
                TotElapsedTime = String.Format("{0}:{1}:{2}", ElapsedTime.Hours.ToString("00"), ElapsedTime.Minutes.ToString("00"), ElapsedTime.Seconds.ToString("00"))

                DoAddLog(String.Format("Task: {0} end {1}...", TaskType, Now().ToString("dd-MM-yyyy HH:mm:ss"), TotElapsedTime))
                DoAddLog(String.Format("Total Elapsed Time {0}", TotElapsedTime))
                ' A row of dashes closes each task row's block, so the blocks from several matched
                ' rows stay apart in the process log.
                DoAddLog("----------------------------------------------------------------------------------------------------")

                ' ProcessTime is stamped in Finally, so it is set when the task succeeded,
                ' when it logged errors, and when the connection never opened. It records that
                ' a run was attempted, not that it worked.
                dra.BeginEdit()
                ' Stamped with the local time at the end of the run. The begin time is not stored
                ' on the row.
                dra.Item("ProcessTime") = Now
                dra.EndEdit()
                ' AcceptChanges runs on the whole queue table, not just this row. Every
                ' pending edit in dsTaskQueue's queue table is marked unchanged here. A later
                ' adapter Update on this table would therefore find nothing to write,
                ' including the ProcessTime just set.
                dsTaskQueue.Tables(FTableTaskQueue).AcceptChanges()

                ' Close runs on every path, including when Open failed, and closing a
                ' connection that never opened does nothing. No branch may hold on to
                ' dbConnection, because it is closed here after each task row.
                dbConnection.Close()
                ' Lets the last log lines paint before the next matched row, if any, opens its own
                ' connection.
                Application.DoEvents()
            End Try
        Next
    End Sub

End Class
