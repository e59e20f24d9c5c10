' Imports customer credit note files (*.grn) from the import folder into the database, one
' document per file. DoSyncData reads each file line by line. The first non-empty row supplies the
' header fields kept in a WMS_AcCusCreditNoteM. Every row, including the first, also supplies a
' detail line (WMS_AcCusCreditNoteD) that is checked against that header and against the sales
' order it refers to. Each valid detail becomes a generated EXEC statement held in a buffer, and
' only a file that passes all checks is saved, posted and moved to the processed folder in one
' transaction on the shared connection. Any error logs that file's messages, moves it to the error
' folder and stops reading it.
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Text
Imports System.Web
Imports System.Globalization

''' <summary>
''' Header of one credit note, filled from the first non-empty row of a file and passed to
''' AddToDocumentMaster. TotalDiscount and TotalPrice start at zero and are summed from the matching
''' sales order lines as each detail row is accepted; they are not taken from the file.
''' </summary>
Public Class WMS_AcCusCreditNoteM
    Public Property DocumentType As String
    Public Property OrderType As String
    Public Property ReceiptNo As String
    Public Property PONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    ''' <summary>
    ''' Parsed from field 7 in the exact form yyyyMMddHHmmss. When parsing fails it is set to 1 Jan
    ''' 1899 and the file fails.
    ''' </summary>
    Public Property GRNConfirmDt As Date
    Public Property TotalDiscount As Decimal
    Public Property TotalPrice As Decimal
    ''' <summary>
    ''' The file name without its extension, so "CN001.grn" gives "CN001".
    ''' </summary>
    Public Property FileName As String
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class
''' <summary>
''' One detail line of a credit note file. The document, receipt and company fields repeat the
''' header's values; DiscountAmount is derived by the task from the unit price, quantity and total.
''' </summary>
Public Class WMS_AcCusCreditNoteD
    Public Property DocumentType As String
    Public Property ReceiptNo As String
    Public Property PONo As String
    Public Property HostHeaderNo As String
    Public Property WarehouseCode As String
    Public Property CompanyCode As String
    Public Property GRNConfirmDt As Date
    ''' <summary>
    ''' Field 8 of the row. When that field is empty it is the row counter i instead, so the first
    ''' row gets 1, and a blank line after the header also moves the number on.
    ''' </summary>
    Public Property HostDetailNo As Integer
    Public Property SKU As String
    Public Property Fullname As String
    Public Property ReceivedQty As Decimal
    Public Property UOM As String
    Public Property UnitCostPrice As Decimal
    ''' <summary>
    ''' Kept as the raw text of field 14 and never converted. It is not passed to the detail
    ''' procedure.
    ''' </summary>
    Public Property DiscountCostPrice As String
    Public Property TotalPrice As Decimal
    Public Property DiscountAmount As Decimal
    Public Property AcCompanyID As String
    Public Property UserID As String
End Class
Partial Public Class WMSBCSTaskRun_Import_Customer_Credit_Note
    Inherits WMSBCSTaskBase

#Region "Constructor"
    Public Sub New()
        ' The task id whose string form selects the stored procedure names in DoSyncData.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_CUSTOMER_CREDIT_NOTE
    End Sub
#End Region

#Region "Local Variables"
    ''' <summary>
    ''' One connection for the whole run. DoSyncData opens it, and every query helper and the save
    ''' transaction share it, so the helpers expect it to be open already.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Default procedure names. DoSyncData replaces both through GetWMSTaskStoredProcName before
    ''' any file is read.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfWMSBCSImportCusCreditNoteM"
    Private strStoreProcName_DetailData As String = "pfWMSBCSImportCusCreditNoteD"
    ''' <summary>
    ''' A transaction begun for each file that is saved. AddToDocumentMaster enlists its command in
    ''' it, so it must be started before that call.
    ''' </summary>
    Private myTransaction As SqlTransaction
#End Region

#Region "Methods"
    ''' <summary>
    ''' Adds nothing to the base class behaviour.
    ''' </summary>
    Overrides Sub RunProcess(paramSyncTriggerMethod As WMSBCSTaskBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        ' The Finally closes the shared connection even when processing a file throws.
        Try

        Dim strTaskMasterData As String = "MasterData"
        Dim strTaskDetailData As String = "DetailData"

        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskMasterData, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strTaskDetailData, strStoreProcName_DetailData)

        ' Only *.grn files directly inside ImportPath are read; subfolders are ignored.
        Dim impPaths As String() = Directory.GetFiles(ImportPath, "*.grn", SearchOption.TopDirectoryOnly)

        ' An empty folder still writes one task log entry with a count of 0.
        If impPaths.Length = 0 Then
            AddToTaskLog(String.Empty, impPaths.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If

        For Each foundFile As String In impPaths
            Dim blnHasError As Boolean = False
            ' SyncErrorLog is shared by all files, so its length here marks where this file's
            ' messages begin. Every failure path logs only the slice from this point on.
            Dim intErrorLogStart As Integer = Me.SyncErrorLog.Length

            Dim sbMiddleLayerImportSQL As New System.Text.StringBuilder

            SetProgressText("Import Customer Credit Note...")

            Dim intCounter As Integer = 0
            ' Counts every physical line, blanks included, so the counter and the progress bar
            ' move once per line read.
            Dim intTotalCount As Integer = System.IO.File.ReadAllLines(foundFile).Length

            pbarMaster.Properties.Maximum = intTotalCount
            pbarMaster.Position = 0

            Using myFileStream As New System.IO.StreamReader(foundFile, System.Text.Encoding.UTF8)

            Dim strLineItem As String
            ' i is the row number within the document. It stays 1 until the first non-empty row
            ' has been handled, so i = 1 means the current row is the header row. It grows after
            ' each accepted row and after each blank line that follows the header.
            Dim i As Integer = 1

            strLineItem = myFileStream.ReadLine

            Dim dtMaster As New WMS_AcCusCreditNoteM

            ' A file with no lines, or only blank ones, never fills the buffer. It is therefore
            ' neither saved, logged nor moved.
            While Not strLineItem Is Nothing
                intCounter += 1

                SetProgressText(String.Format("Import Customer Credit Note [{0} / {1}]...", intCounter.ToString, intTotalCount.ToString))

                pbarMaster.Position += 1
                ' Lets the form repaint and respond between lines.
                System.Windows.Forms.Application.DoEvents()

                ' Blank lines are skipped. Before the header they leave i unchanged; after it they
                ' still count towards the default item number.
                If strLineItem = String.Empty Then
                    If i = 1 Then
                    Else
                        i = i + 1
                    End If

                    strLineItem = myFileStream.ReadLine

                Else
                    ' Fields are split on every semicolon with no quoting, so a semicolon inside a
                    ' name shifts all later fields.
                    Dim strLines() As String = strLineItem.Split(";"c)

                    ' The first field must be ECOMMRTN or INTERCO-RTN, in any case. A first row of
                    ' another type stops reading; the file is neither logged nor moved and stays in
                    ' the folder. A later row of another type fails the file.
                    If strLines(0).ToString.ToUpper = "ECOMMRTN" Or strLines(0).ToString.ToUpper = "INTERCO-RTN" Then

                    ElseIf i = 1 Then
                        Exit While
                    Else
                        blnHasError = True
                        Me.SyncStatus = SyncStatusEnum.Failed
                        Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", strLines(0).ToString))
                    End If

                    ' A row needs at least 16 fields. A shorter one, header row included, fails the
                    ' file instead of throwing.
                    If strLines.Length < 16 Then
                        blnHasError = True
                        Me.SyncStatus = SyncStatusEnum.Failed
                        Me.SyncErrorLog.AppendLine(String.Format("Incorrect number of fields: {0}", strLines.Length))
                    ElseIf i = 1 Then
                        ' Header fields come from positions 0 to 7 of the first row. Positions 8
                        ' to 15 of the same row are read again below as the first detail line.
                        With dtMaster
                            .DocumentType = strLines(0).ToString
                            .OrderType = strLines(1).ToString
                            .ReceiptNo = strLines(2).ToString
                            .PONo = strLines(3).ToString
                            .HostHeaderNo = strLines(4).ToString
                            .WarehouseCode = strLines(5).ToString
                            .CompanyCode = strLines(6).ToString

                            Dim ciCurr As CultureInfo = CultureInfo.CurrentCulture
                            If Date.TryParseExact(strLines(7).ToString, "yyyyMMddHHmmss", ciCurr, DateTimeStyles.None, .GRNConfirmDt) Then
                            Else
                                .GRNConfirmDt = New Date(1899, 1, 1)
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("{0} : {1}", "Incorrect Date format", strLines(7).ToString))
                            End If

                            .TotalDiscount = 0
                            .TotalPrice = 0

                            .FileName = System.IO.Path.GetFileNameWithoutExtension(foundFile)

                            .AcCompanyID = Me.AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' With company filtering switched on, a file for another company stops
                            ' reading without an error. It is not logged, saved or moved, and
                            ' stays in the folder for the next run.
                            If IsImportFileByWMSCompanyCode = "Y" AndAlso .CompanyCode <> WMSCompanyCode Then
                                Exit While
                            End If

                            ' All header checks run even after one has failed, so the log lists
                            ' every header problem together.
                            If .ReceiptNo.Length > 20 Then
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                            End If

                            ' ReceiptNo is looked up as the key of AcCusCreditNoteM, so a document
                            ' that was already imported fails the file.
                            If IsRecordExist(.ReceiptNo) Then
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Document {0} already exist", .ReceiptNo))
                            End If

                            If Not IsWarehouseExist(.WarehouseCode) Then
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("WarehouseCode {0} does not exist", .WarehouseCode))
                            End If

                            ' HostHeaderNo is used as the sales order number. The detail checks
                            ' below look up that order's lines by the same value.
                            If Not IsSOExist(.HostHeaderNo) Then
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Sales Order {0} does not exist", .HostHeaderNo))
                            End If
                        End With
                    End If

                    ' Reached for every row whose checks have passed so far, the header row
                    ' included, so a file with one row yields one detail line.
                    If blnHasError = False Then
                        Dim dtDetail As New WMS_AcCusCreditNoteD

                        With dtDetail
                            .GRNConfirmDt = dtMaster.GRNConfirmDt
                            Try
                            If strLines(8).ToString = String.Empty Then
                                .HostDetailNo = i
                            Else
                                ' A non-numeric item number, quantity or price, or a short row,
                                ' fails the file and is logged. Decimals parse with the current culture.
                                .HostDetailNo = CInt(strLines(8).ToString)
                            End If

                            .SKU = strLines(9).ToString
                            .Fullname = strLines(10).ToString
                            .ReceivedQty = Convert.ToDecimal(strLines(11).ToString)
                            .UOM = strLines(12).ToString
                            .UnitCostPrice = Convert.ToDecimal(strLines(13).ToString)
                            .DiscountCostPrice = strLines(14).ToString
                            .TotalPrice = Convert.ToDecimal(strLines(15).ToString)
                            Catch ex As Exception
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(ex.Message)
                                sbMiddleLayerImportSQL.Clear()
                                AddToTaskLog(foundFile, intTotalCount, intCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLineItem), File.ReadAllText(foundFile))
                                ' The reader is disposed before MoveFile so the file is no longer
                                ' held open when it is moved.
                                myFileStream.Dispose()
                                MoveFile(foundFile, TaskStatus.Err)
                                Exit While
                            End Try
                            ' Example: unit price 10, quantity 3 and total 27 give a discount
                            ' amount of 3. A total above unit price times quantity gives a
                            ' negative amount.
                            .DiscountAmount = (dtDetail.UnitCostPrice * dtDetail.ReceivedQty) - dtDetail.TotalPrice
                            .AcCompanyID = Me.AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' Each row must repeat the header's document type, document number,
                            ' PO, sales order, warehouse and company values exactly. For the
                            ' header row itself these always match.
                            If strLines(0).ToString = dtMaster.DocumentType Then
                                dtDetail.DocumentType = dtMaster.DocumentType
                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document Type: {0}", strLines(0).ToString))
                            End If

                            If strLines(2).ToString = dtMaster.ReceiptNo Then
                                dtDetail.ReceiptNo = dtMaster.ReceiptNo
                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Document No: {0}", strLines(2).ToString))
                            End If

                            If strLines(3).ToString = dtMaster.PONo Then
                                dtDetail.PONo = dtMaster.PONo
                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect PO No: {0}", strLines(3).ToString))
                            End If

                            If strLines(4).ToString = dtMaster.HostHeaderNo Then
                                dtDetail.HostHeaderNo = dtMaster.HostHeaderNo
                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect HostHeaderNo: {0}", strLines(4).ToString))
                            End If

                            If strLines(5).ToString = dtMaster.WarehouseCode Then
                                dtDetail.WarehouseCode = dtMaster.WarehouseCode
                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Warehouse Code: {0}", strLines(5).ToString))
                            End If

                            If strLines(6).ToString = dtMaster.CompanyCode Then
                                dtDetail.CompanyCode = dtMaster.CompanyCode
                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Incorrect Company Code: {0}", strLines(6).ToString))
                            End If

                            ' The SKU and UOM must exist as stock and must also match the numbered
                            ' line of the sales order.
                            If IsStockExist(.SKU, .UOM) = False Then
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Stock ID {0} not found", .SKU))
                            End If

                            ' CheckSameStock looks for the sales order line by document, item
                            ' number, SKU, UOM and company id. No matching row counts as a
                            ' mismatch.
                            If CheckSameStock(.HostHeaderNo, .HostDetailNo, .SKU, .UOM) Then

                            Else
                                blnHasError = True
                                Me.SyncStatus = SyncStatusEnum.Failed
                                Me.SyncErrorLog.AppendLine(String.Format("Stock ID {0} and UOM {1} does not match in SO Document {2} in Item No {3}", .SKU, .UOM, .HostHeaderNo, .HostDetailNo))
                            End If
                        End With

                        With dtMaster
                            ' The header totals use the sales order's discount and unit price,
                            ' rounded line by line through DoRoundOffPrice, not the prices in the
                            ' file. Example: an order unit price of 12.50 and a received quantity
                            ' of 2 add the rounded value of 25.00 to TotalPrice. This also runs
                            ' after a failed check above, but the file then fails and dtMaster is
                            ' never saved.
                            .TotalDiscount += DoRoundOffPrice(GetMatchingItemDiscountAmount(dtDetail.HostHeaderNo, dtDetail.HostDetailNo, dtDetail.SKU, dtDetail.UOM))
                            .TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(dtDetail.HostHeaderNo, dtDetail.HostDetailNo, dtDetail.SKU, dtDetail.UOM) * dtDetail.ReceivedQty)
                        End With

                        If blnHasError = False Then
                            ' Placeholders tagged #s or #n are filled by SetParameter, and
                            ' GenerateScript renders the result as SQL text. Nothing runs yet: the
                            ' script is only buffered until the whole file has passed. Warehouse,
                            ' document type and date are not sent per line.
                            Dim cmdImportCustomerCreditNoteDetail As New SymeTra(String.Format("EXEC [{0}] @ReceiptNo#s, @PONo#s, @HostHeaderNo#s, @CompanyCode#s, @HostDetailNo#n, @SKU#s, @Fullname#s, @ReceivedQty#n, @UOM#s, @UnitCostPrice#n, @TotalPrice#n, @DiscountAmount#n, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))
                            With dtDetail
                                cmdImportCustomerCreditNoteDetail.SetParameter("ReceiptNo", .ReceiptNo, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("PONo", .PONo, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("HostHeaderNo", .HostHeaderNo, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("CompanyCode", .CompanyCode, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("HostDetailNo", .HostDetailNo)
                                cmdImportCustomerCreditNoteDetail.SetParameter("SKU", .SKU, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("Fullname", .Fullname, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("ReceivedQty", .ReceivedQty)
                                cmdImportCustomerCreditNoteDetail.SetParameter("UOM", .UOM, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("UnitCostPrice", .UnitCostPrice)
                                cmdImportCustomerCreditNoteDetail.SetParameter("TotalPrice", .TotalPrice)
                                cmdImportCustomerCreditNoteDetail.SetParameter("DiscountAmount", .DiscountAmount)
                                cmdImportCustomerCreditNoteDetail.SetParameter("AcCompanyID", .AcCompanyID, True)
                                cmdImportCustomerCreditNoteDetail.SetParameter("AcUserID", .UserID, True)
                            End With

                            sbMiddleLayerImportSQL.AppendLine(cmdImportCustomerCreditNoteDetail.GenerateScript(False))

                            ' i advances only for accepted rows, which keeps the default item
                            ' number in step with the row position.
                            i = i + 1
                            strLineItem = myFileStream.ReadLine
                        Else
                            ' Clearing the buffer also keeps the save block after the loop from
                            ' running for this file.
                            sbMiddleLayerImportSQL.Clear()
                            AddToTaskLog(foundFile, intTotalCount, intCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLineItem), File.ReadAllText(foundFile))
                            myFileStream.Dispose()
                            MoveFile(foundFile, TaskStatus.Err)
                            Exit While
                        End If
                    Else
                        ' Header, field-count and document-type errors end up here. The buffer
                        ' needs no clearing because blnHasError already blocks the save.
                        AddToTaskLog(foundFile, intTotalCount, intCounter, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLineItem), File.ReadAllText(foundFile))
                        myFileStream.Dispose()
                        MoveFile(foundFile, TaskStatus.Err)
                        Exit While
                    End If
                End If

            End While

            ' Saves only when no row failed and at least one detail statement was buffered.
            If blnHasError = False AndAlso sbMiddleLayerImportSQL.Length > 0 Then
                SetProgressText(String.Format("Saving Document {0} ...", dtMaster.ReceiptNo))
                System.Windows.Forms.Application.DoEvents()
                ' The header procedure, the buffered detail script and the posting procedure run
                ' in this order inside one transaction. It is committed only after posting
                ' returns.
                myTransaction = myConnection.BeginTransaction()
                AddToDocumentMaster(dtMaster)
                Dim cmdMiddleLayerImportSQL As New SqlCommand(sbMiddleLayerImportSQL.ToString, myConnection) With {.CommandType = CommandType.Text, .CommandTimeout = 600, .Transaction = myTransaction}
                cmdMiddleLayerImportSQL.ExecuteNonQuery()

                Dim sb As New StringBuilder
                ' Posting is called with ReceiptNo as the document number, after the header and
                ' all lines have been written in the same transaction.
                Dim myCommand As New SymeTra("EXEC dbo.pfPostCusCreditNote @DocumentNo#s")
                myCommand.SetParameter("DocumentNo", dtMaster.ReceiptNo, True)
                sb.AppendLine(myCommand.GenerateScript(False))

                Dim cmdPostCusCreditNote As New SqlCommand(sb.ToString, myConnection) With {.CommandType = CommandType.Text, .CommandTimeout = 600, .Transaction = myTransaction}
                cmdPostCusCreditNote.ExecuteNonQuery()
                myTransaction.Commit()

                ' Success entry with an error count of 0 and the file's full text. The file is
                ' then moved to the processed folder.
                AddToTaskLog(foundFile, intTotalCount, intCounter, 0, String.Empty, File.ReadAllText(foundFile))
                myFileStream.Dispose()
                MoveFile(foundFile, TaskStatus.Processed)
            End If
            End Using

        Next
        Finally
            myConnection.Close()
        End Try
        ' Set to full after every run, including one that found no files.
        pbarMaster.Position = pbarMaster.Properties.Maximum
    End Sub

    ''' <summary>
    ''' The result starts as True and becomes False only when the query on the credit note id
    ''' returns no rows.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim blnResult As Boolean = True
        Try
            Using daMasterRecord As New SqlDataAdapter("SELECT 1 AS Result FROM AcCusCreditNoteM WHERE AcCusCreditNoteMID = @AcCusCreditNoteMID", myConnection)
                daMasterRecord.SelectCommand.CommandType = CommandType.Text
                daMasterRecord.SelectCommand.Parameters.AddWithValue("@AcCusCreditNoteMID", paramDocNum)
                Dim dtMaster As New DataTable
                daMasterRecord.Fill(dtMaster)

                If dtMaster.Rows.Count = 0 Then
                    blnResult = False
                End If
            End Using
        Catch ex As Exception

        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' Checks only the sales order header by its id, without the company filter used by the line
    ''' queries below. The result starts as True and becomes False only when no row is returned.
    ''' </summary>
    Private Function IsSOExist(ByVal paramDocNum As String) As Boolean
        Dim blnResult As Boolean = True
        Try
            Using daMasterRecord As New SqlDataAdapter("SELECT 1 AS Result FROM AcCusSalesOrderM WHERE AcCusSalesOrderMID = @AcCusSalesOrderMID", myConnection)
                daMasterRecord.SelectCommand.CommandType = CommandType.Text
                daMasterRecord.SelectCommand.Parameters.AddWithValue("@AcCusSalesOrderMID", paramDocNum)
                Dim dtMaster As New DataTable
                daMasterRecord.Fill(dtMaster)

                If dtMaster.Rows.Count = 0 Then
                    blnResult = False
                End If
            End Using
        Catch ex As Exception

        End Try
        Return blnResult
    End Function

    ''' <summary>
    ''' True only when the generated query finds at least one sales order line with the same
    ''' document, item number, SKU, UOM and company id.
    ''' </summary>
    Private Function CheckSameStock(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Boolean
        Dim blnResult As Boolean = True
        Dim myCommand As New SymeTra("SELECT 1 AS Result FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        myCommand.SetParameter("DocumentNo", paramDocNum, True)
        myCommand.SetParameter("ItemNo", paramLineNum)
        myCommand.SetParameter("AcStockID", paramStockID, True)
        myCommand.SetParameter("AcStockUOMID", paramUOMID, True)
        myCommand.SetParameter("AcCompanyID", Me.AcCompanyID, True)
        Dim strSQL As String = myCommand.GenerateScript(False)

        Using daMasterRecord As New SqlDataAdapter(strSQL, myConnection)
            daMasterRecord.SelectCommand.CommandType = CommandType.Text
            Dim dtMaster As New DataTable
            daMasterRecord.Fill(dtMaster)

            If dtMaster.Rows.Count = 0 Then
                blnResult = False
            End If
        End Using
        Return blnResult
    End Function

    ''' <summary>
    ''' Returns 0 when no line matches or the stored discount is null. If several rows match, the
    ''' last row read wins.
    ''' </summary>
    Private Function GetMatchingItemDiscountAmount(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        Dim decResult As Decimal = 0
        Dim myCommand As New SymeTra("SELECT ISNULL(ItemDiscountAmount,0) AS ItemDiscountAmount FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        myCommand.SetParameter("DocumentNo", paramDocNum, True)
        myCommand.SetParameter("ItemNo", paramLineNum)
        myCommand.SetParameter("AcStockID", paramStockID, True)
        myCommand.SetParameter("AcStockUOMID", paramUOMID, True)
        myCommand.SetParameter("AcCompanyID", Me.AcCompanyID, True)
        Dim strSQL As String = myCommand.GenerateScript(False)

        Using daMasterRecord As New SqlDataAdapter(strSQL, myConnection)
            daMasterRecord.SelectCommand.CommandType = CommandType.Text
            Dim dtMaster As New DataTable
            daMasterRecord.Fill(dtMaster)

            For Each dtMasterRow As DataRow In dtMaster.Rows
                decResult = CDec(dtMasterRow("ItemDiscountAmount"))
            Next
        End Using
        Return decResult
    End Function

    ''' <summary>
    ''' Returns 0 when no line matches or the stored unit price is null. If several rows match, the
    ''' last row read wins.
    ''' </summary>
    Private Function GetMatchingItemPrice(ByVal paramDocNum As String, ByVal paramLineNum As Integer, ByVal paramStockID As String, ByVal paramUOMID As String) As Decimal
        Dim decResult As Decimal = 0
        Dim myCommand As New SymeTra("SELECT ISNULL(ItemUnitPrice,0) AS ItemUnitPrice FROM AcCusSalesOrderD WHERE AcCusSalesOrderMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        myCommand.SetParameter("DocumentNo", paramDocNum, True)
        myCommand.SetParameter("ItemNo", paramLineNum)
        myCommand.SetParameter("AcStockID", paramStockID, True)
        myCommand.SetParameter("AcStockUOMID", paramUOMID, True)
        myCommand.SetParameter("AcCompanyID", Me.AcCompanyID, True)
        Dim strSQL As String = myCommand.GenerateScript(False)

        Using daMasterRecord As New SqlDataAdapter(strSQL, myConnection)
            daMasterRecord.SelectCommand.CommandType = CommandType.Text
            Dim dtMaster As New DataTable
            daMasterRecord.Fill(dtMaster)

            For Each dtMasterRow As DataRow In dtMaster.Rows
                decResult = CDec(dtMasterRow("ItemUnitPrice"))
            Next
        End Using
        Return decResult
    End Function

    ''' <summary>
    ''' Runs the master procedure with the header values as named parameters on myTransaction.
    ''' DoSyncData calls it right after BeginTransaction, so it shares that transaction's commit.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramCusCreditNoteM As WMS_AcCusCreditNoteM)
        Dim cmdImportSalesInvoiceMaster As New SqlCommand(strStoreProcName_MasterData, myConnection) With {.CommandType = CommandType.StoredProcedure, .CommandTimeout = 600, .Transaction = myTransaction}
        With paramCusCreditNoteM
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("ReceiptNo", .ReceiptNo)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("PONo", .PONo)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("HostHeaderNo", .HostHeaderNo)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("GRNConfirmDt", .GRNConfirmDt)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("TotalDiscount", .TotalDiscount)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("FileName", .FileName)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("AcCompanyID", .AcCompanyID)
            cmdImportSalesInvoiceMaster.Parameters.AddWithValue("AcUserID", .UserID)
        End With

        cmdImportSalesInvoiceMaster.ExecuteNonQuery()
    End Sub
#End Region

End Class
