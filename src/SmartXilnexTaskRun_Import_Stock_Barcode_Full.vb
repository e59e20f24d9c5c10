' Downloads barcode lookup records from the Xilnex sync API in one call and turns each record into
' an EXEC script line for a stored procedure. The lines are sent to the database in batches of
' 1000, each wrapped in its own BEGIN TRAN/COMMIT. Once every batch is saved, a data manager step
' applies the stock changes. The progress bar, label and task log are updated per batch. Any
' failure, including a failed download, jumps to one Catch that logs the counters reached and
' appends the message to SyncErrorLog, skipping any batches and the apply step not yet run.
Imports System.Data.SqlClient
Imports FlexCel.Core
Imports Stimulsoft.Report.Components
Imports System.Text

Public Class SmartXilnexTaskRun_Import_Stock_Barcode_Full
    Inherits SmartXilnexTaskBase

    Private myConnection As New SqlClient.SqlConnection

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        Me.AcXilnexTaskMID = SmartXilnexTaskBase.SmartXilnexTaskEnum.XILNEX_IMPORT_STOCK_BARCODE_FULL
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The start time is taken once with milliseconds and passed to every AddToTaskLog call, so
        ' all log rows of one run share it.
        Dim vSyncProcessStartDateStr As String = Now.ToString("yyyy-MM-dd HH:mm:ss.fff")
        ' Counts full batches committed inside the loop. It is still 0 in the begin log and in the
        ' Catch if the failure comes before the first flush.
        Dim vSyncProcessPageNumber As Integer = 0

        Dim vMySmartXilnexStore As SmartXilnexStore = Me.MySmartXilnexStore
        Dim vXilnexhManager As New ValbeRo.SmartXilnexManager(vMySmartXilnexStore)

        Dim SyncParams As New SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Params
        Dim SyncResponse As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Response = Nothing
        Dim SyncResponseJson As String = String.Empty

        Dim vSyncProcessCompanyID As String = AcCompanyID
        Dim vSyncProcessUser As String = "PROCESS MANAGER"

        '-- VARIABLES
        Dim vsbCmdAppend As New StringBuilder
        ' Declared outside the Try so the Catch can log it; it stays 0 if the download itself
        ' fails.
        Dim vRowCount As Integer = 0

        Try
            lblProgress.Text = "Downloading barcodes from Xilnex..."
            DoAddLog(lblProgress.Text)

            ' On a False result, the raw response text is thrown as the error message in the Else
            ' branch.
            If vXilnexhManager.DoSyncAPI_SyncBarcodeLookup_ByLimitAndStartTimeStamp(SyncParams, SyncResponse, SyncResponseJson) = True Then

                Dim vLimit As Integer = 1000
                Dim vSaveCount As Integer = 1
                Dim vTotalSavePage As Integer = 0
                Dim vPageNumber As Integer = 0
                ' The number of pages is rounded up, e.g. 2500 records give 2.5, so 3 pages. With
                ' 0 records it is 0 and the loop does nothing, but the apply step below still
                ' runs.
                vTotalSavePage = Math.Ceiling(SyncResponse.data.barcodeLookups.Count / vLimit)

                vRowCount = SyncResponse.data.barcodeLookups.Count

                pbarMaster.Position = 0
                pbarMaster.Properties.Maximum = vTotalSavePage

                lblProgress.Text = $"Total records to be saved to database (AcXilnexStockBarcode): {vRowCount.ToString("n0")} [Total Pages: {vTotalSavePage}]"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                '-- UPDATE LOG (BEGIN) ----------------------------------------------------
                AddToTaskLog(vSyncProcessStartDateStr, vSyncProcessPageNumber, vRowCount, vRowCount, 0, SyncResponseJson)

                ' Despite its name, vPageNumber counts records, not pages; it is what the Mod test
                ' below uses to find every 1000th record.
                For Each vBarcodeLookup As SmartXilnexStore_SyncAPI_SyncBarcodeLookup_Data_BarcodeLookups In SyncResponse.data.barcodeLookups
                    vPageNumber += 1


                    ' Missing text fields are set to empty strings so Trim and SetParameter below
                    ' receive a value rather than Nothing.
                    If vBarcodeLookup.barcode Is Nothing Then
                        vBarcodeLookup.barcode = String.Empty
                    End If

                    If vBarcodeLookup.matrixId Is Nothing Then
                        vBarcodeLookup.matrixId = String.Empty
                    End If

                    If vBarcodeLookup.matrixBarcode Is Nothing Then
                        vBarcodeLookup.matrixBarcode = String.Empty
                    End If

                    If vBarcodeLookup.batchNo Is Nothing Then
                        vBarcodeLookup.batchNo = String.Empty
                    End If

                    ' Each #s placeholder is filled by SetParameter, and GenerateScript then
                    ' renders the finished statement as text for the batch buffer.
                    Dim vsmCmdSaveStockBarcodeXilnex As New SymeTra("EXEC pfAcXilnexStockBarcodeAddNewUpdateExists  " &
                                                                         "@AcXilnexStockBarcodeID#s, " &
                                                                         "@AcXilnexItemID#s, " &
                                                                         "@XilnexBarcode#s, " &
                                                                         "@XilnexDeleted#s, " &
                                                                         "@XilnexMatrixID#s, " &
                                                                         "@XilnexMatrixBarcode#s, " &
                                                                         "@XilnexBatchNo#s, " &
                                                                         "@AcUserID#s")
                    With vsmCmdSaveStockBarcodeXilnex
                        .SetParameter("AcXilnexStockBarcodeID", vBarcodeLookup.id.ToString, True)
                        .SetParameter("AcXilnexItemID", vBarcodeLookup.itemId.ToString, True)
                        .SetParameter("XilnexBarcode", vBarcodeLookup.barcode.Trim, True)

                        ' The comparison ignores case, so "True" or "TRUE" map to Y; any other
                        ' text maps to N.
                        If vBarcodeLookup.deleted.ToLower.Equals("true") = True Then
                            .SetParameter("XilnexDeleted", "Y", True)
                        Else
                            .SetParameter("XilnexDeleted", "N", True)
                        End If

                        .SetParameter("XilnexMatrixID", vBarcodeLookup.matrixId, True)
                        .SetParameter("XilnexMatrixBarcode", vBarcodeLookup.matrixBarcode, True)
                        .SetParameter("XilnexBatchNo", vBarcodeLookup.batchNo, True)
                        .SetParameter("AcUserID", vSyncProcessUser, True)
                    End With

                    vsbCmdAppend.AppendLine(vsmCmdSaveStockBarcodeXilnex.GenerateScript)

                    ' A flush happens on records 1000, 2000 and so on. With 2500 records, two
                    ' batches are saved here and the last 500 are left for the block after the
                    ' loop.
                    If vPageNumber Mod vLimit = 0 Then
                        vSyncProcessPageNumber += 1

                        pbarMaster.Position += 1

                        ' There is one page only when there are at most 1000 records, so reaching
                        ' this branch means exactly 1000, and vRowCount equals the batch size.
                        If vTotalSavePage = 1 Then
                            AddToTaskLog(vSyncProcessStartDateStr, vSyncProcessPageNumber, vRowCount, vRowCount, 0, String.Empty)

                            lblProgress.Text = $"Total records to be saved to database (AcXilnexStockBarcode): {vRowCount.ToString("n0")} [Page {vSaveCount}/{vTotalSavePage}]"
                        Else
                            AddToTaskLog(vSyncProcessStartDateStr, vSyncProcessPageNumber, vLimit, vLimit, 0, String.Empty)

                            lblProgress.Text = $"Total records to be saved to database (AcXilnexStockBarcode): {vLimit.ToString("n0")} [Page {vSaveCount}/{vTotalSavePage}]"
                        End If

                        '-- UPDATE LOG (END) ----------------------------------------------------
                        DoAddLog(lblProgress.Text)
                        Application.DoEvents()

                        ' Each batch commits as one unit. Batches committed earlier stay in the
                        ' table if a later batch fails.
                        Dim vsbCmd As New StringBuilder
                        vsbCmd.AppendLine("BEGIN TRAN")
                        vsbCmd.AppendLine(vsbCmdAppend.ToString)
                        vsbCmd.AppendLine("COMMIT")

                        Dim vErrorText As String = String.Empty
                        Dim vXlnDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)

                        '' DO SAVE
                        If vXlnDataManager.DoSaveToDatabase_AcXilnexStockBarcode(vsbCmd.ToString, vErrorText) = False Then
                            ' Throwing here skips the remaining batches and the stock apply step,
                            ' and control goes to the Catch.
                            Throw New Exception(vErrorText)
                        End If

                        vSaveCount += 1
                        ' The buffer is cleared so the next batch starts empty and the leftover
                        ' check after the loop sees only unsaved rows.
                        vsbCmdAppend.Length = 0
                    End If
                Next

                ' This is reached only when the record count is not a multiple of 1000, because
                ' otherwise the last in-loop flush already emptied the buffer.
                If vsbCmdAppend.Length > 0 Then
                    'WILL EXECUTE TO ADD THE REMAINING ROWS
                    pbarMaster.Position += 1
                    Dim vsbCmd As New StringBuilder
                    vsbCmd.AppendLine("BEGIN TRAN")
                    vsbCmd.AppendLine(vsbCmdAppend.ToString)
                    vsbCmd.AppendLine("COMMIT")

                    ' The leftover count is vRowCount Mod vLimit, e.g. 2500 gives 500. vSaveCount
                    ' has already advanced to the last page number, 3 in that example.
                    lblProgress.Text = $"Total records to be saved to database (AcXilnexStockBarcode): {(vRowCount Mod vLimit).ToString("n0")} [Page {vSaveCount}/{vTotalSavePage}]"
                    DoAddLog(lblProgress.Text)
                    Application.DoEvents()

                    Dim vErrorText As String = String.Empty
                    Dim vXlnDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)
                    If vXlnDataManager.DoSaveToDatabase_AcXilnexStockBarcode(vsbCmd.ToString, vErrorText) = False Then
                        Throw New Exception(vErrorText)
                    End If

                End If

                'MODIFIED 2023-03-15 : ADDED THIS CODE, FOR SAVE SHOULD BE DONE HERE... previously the save is at XilnexSalesOrder
                Dim vsmDataManager As New SmartXilnexDataManager(Me.myDBConnection.DBConnectionString)

                lblProgress.Text = $"Applying new and changes of stock: {vRowCount.ToString("n0")}"
                DoAddLog(lblProgress.Text)
                Application.DoEvents()

                Dim vMessageUpdateStockQty As String = String.Empty
                ' Runs only after every batch above saved without error. A False result throws so
                ' the Catch records the returned message.
                If vsmDataManager.DoSaveToDatabase_Apply_XilnexStock(vMessageUpdateStockQty) = False Then
                    Throw New Exception(vMessageUpdateStockQty)
                End If

                lblProgress.Text = $"Process completed."
                Application.DoEvents()
            Else
                Throw New Exception(SyncResponseJson)
            End If
        Catch ex As Exception
            ' Logs the page and row counters reached at failure, with the exception message in
            ' place of the response JSON. The error is collected in SyncErrorLog rather than
            ' rethrown.
            AddToTaskLog(vSyncProcessStartDateStr, vSyncProcessPageNumber, vRowCount, vRowCount, 0, ex.Message)
            lblProgress.Text = $"Process completed with errors."
            SyncErrorLog.AppendLine(ex.Message)
            Application.DoEvents()
        End Try

    End Sub

End Class
