' Reads each semicolon-delimited ".zalvenix" file in ImportPath and takes the header from its
' first TRANSFER record. The header is checked against the database: the document number must be
' new and the warehouse, the locations and the stock transit must exist. Each line is then checked
' against the header and against the matching stock transit line, and one EXEC statement per
' accepted line is buffered. When every line passes, a single transaction inserts the master row,
' runs the buffered detail statements and posts the document, and the file moves to Processed. The
' first failure logs only this file's errors and moves the file to Err. The helper queries share
' myConnection, so they work only while DoSyncData holds it open.
Imports System.IO
Imports System.Text
Imports Newtonsoft.Json.Bson
Imports System.Globalization
Imports DevExpress.XtraSpreadsheet.Model

''' <summary>
''' Imports "*.zalvenix" files from ImportPath. Each file is one document, and a file is saved only if
''' every line passes. Line statements are buffered in strLOG and run only after the whole file has
''' been read.
''' </summary>
Public Class WMSBCSTaskRun_Import_Stock_Transfer_Zalvenix
    Inherits WMSBCSTaskBase
    Private Const TransferType As String = "ZALVENIX"

    ''' <summary>
    ''' Adds nothing of its own and only runs the base process.
    ''' </summary>
    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub


    ''' <summary>
    ''' Replaced and opened at the start of DoSyncData and closed in its Finally. Every helper query
    ''' in this class runs on it.
    ''' </summary>
    Private myConnection As New SqlClient.SqlConnection
    ''' <summary>
    ''' Set for each file just before the save. AddToDocumentMaster attaches it to its command, so
    ''' the master insert, the detail batch and the posting commit or roll back together.
    ''' </summary>
    Private myTransaction As SqlClient.SqlTransaction
    ''' <summary>
    ''' Each name is passed as the third argument of GetWMSTaskStoredProcName in DoSyncData, and the
    ''' result of that call replaces it.
    ''' </summary>
    Dim strStoreProcName_MasterData As String = "pfWMSBCSImportStockTransferM"
    Dim strStoreProcName_DetailData As String = "pfWMSBCSImportStockTransferD"

    Public Sub New()
        ' The task ID's ToString is the key for the stored procedure name lookups in DoSyncData.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TRANSFER_ZALVENIX


    End Sub


    Protected Overrides Sub DoSyncData()


        MyBase.DoSyncData()

        ' Open sits outside the Try, so the Finally that closes the connection is reached only
        ' once it is open.
        myConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strProcessName As String = "MasterData"
        Dim strProcessName1 As String = "DetailData"
        ' The names are looked up per process: "MasterData" for the header procedure and
        ' "DetailData" for the line procedure.
        strStoreProcName_MasterData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strProcessName, strStoreProcName_MasterData)
        strStoreProcName_DetailData = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, strProcessName1, strStoreProcName_DetailData)
        Dim Files() As String
        Files = Directory.GetFiles(ImportPath, "*.zalvenix", SearchOption.TopDirectoryOnly)

        ' With no matching files, one task log entry with zero counts and Err_Msg_Import is
        ' written, and the loop below does nothing.
        If Files.Length = 0 Then
            AddToTaskLog(String.Empty, Files.Length, 0, 0, Err_Msg_Import, String.Empty)

        End If

        For Each strFile In Files
            ' Marks where this file's messages begin in SyncErrorLog. ToString(start, length -
            ' start) later hands only this file's errors to ErrorLog.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length
            ' Set by any failed check. Once set, no further line is buffered and the document is
            ' not saved.
            Dim blnErr As Boolean = False

            '61597

            Dim strLOG As New StringBuilder
            SetProgressText("Import Stock Transfer...")
            Dim intRecCount As Integer = 0

            ' The whole file is read once only to count its lines, blank ones included, for the
            ' progress bar and the task log counts. The StreamReader then reads it a second time.
            Dim TotalCount As Integer = System.IO.File.ReadAllLines(strFile).Length
            pbarMaster.Properties.Maximum = TotalCount

            pbarMaster.Position = 0

            Dim sr As New StreamReader(strFile, System.Text.Encoding.UTF8)
            Dim strLine As String
            ' Stays 1 until the first record is accepted, so that record fills the header and is
            ' also saved as the first detail line. Each accepted line adds one, which keeps later
            ' records out of the header block.
            Dim intHeaderRecNo As Integer = 1
            ' Priming read. Each success path reads the next line itself, and each failure path
            ' leaves the loop.
            strLine = sr.ReadLine()
            ' One header per file; the line checks compare each record's fields against it.
            Dim stockTransferM As New AcStockTransferM_ZALVENIX
            Try

            While Not strLine Is Nothing

                intRecCount += 1
                SetProgressText(String.Format("Import Stock Transfer [{0} / {1}]...", intRecCount.ToString,
                                          TotalCount.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint the progress text and bar during the import.
                Application.DoEvents()

                If strLine = String.Empty Then
                    ' A blank line before the first record leaves the count at 1, so the next
                    ' record still becomes the header. A blank line after it only adds one.
                    If intHeaderRecNo <> 1 Then intHeaderRecNo = intHeaderRecNo + 1
                    strLine = sr.ReadLine()
                    Continue While
                End If

                ' Fields are read by position, 0 to 13. Split always returns at least one element,
                ' so Record(0) exists even on a line with no ';'.
                Dim Record = strLine.Split(";"c)

                ' A first record whose first field is not TRANSFER, in any case, stops reading;
                ' the file is neither saved nor moved. A later record of another document type
                ' fails the file.
                If Not Record(0).ToString.ToUpper = "TRANSFER" Then
                    If intHeaderRecNo = 1 Then Exit While
                    blnErr = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine($"Incorrect Document Type: {Record(0).ToString}")
                End If

                ' A record with fewer than 14 fields fails the file and is logged below.
                If Record.Length < 14 Then
                    blnErr = True
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine($"Incorrect number of fields: {Record.Length}")
                End If

                ' The header is filled only from the first record, and only if the type and
                ' field-count checks passed.
                If intHeaderRecNo = 1 AndAlso Not blnErr Then

                    With stockTransferM
                        .DocumentType = Record(0).ToString
                        .OrderType = Record(1).ToString
                        .SONo = Record(2).ToString
                        .WarehouseCode = Record(3).ToString
                        .CompanyCode = Record(4).ToString

                        ' The ship date must match "yyyyMMddHHmmss" exactly. A mismatch stores a
                        ' fixed fallback date and fails the file.
                        If Date.TryParseExact(Record(5).ToString,
                                                        "yyyyMMddHHmmss",
                                                        CultureInfo.CurrentCulture,
                                                        DateTimeStyles.None,
                                                        .ShippedDt) = False Then
                            .ShippedDt = New DateTime(1899, 1, 1)
                            blnErr = True

                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"{"Incorrect Date format"} : {Record(5).ToString}")
                        End If

                        .SpecialInstruction = Record(6).ToString
                        .FromLoc = Record(7).ToString
                        .ShipToCode = Record(8).ToString
                        .TotalCost = 0
                        .TotalPrice = 0
                        ' Only the name without folder or extension is stored with the document.
                        .FileName = Path.GetFileNameWithoutExtension(strFile)
                        .UserID = "PROCESS MANAGER"

                        ' When company filtering is on, a file with another company code stops
                        ' reading before any other check runs. blnErr stays False and strLOG is
                        ' empty, so the file is not saved, logged or moved and stays in
                        ' ImportPath.
                        If IsImportFileByWMSCompanyCode = "Y" Then
                            If Not .CompanyCode = WMSCompanyCode Then Exit While
                        End If

                        ' Every header check below runs even after an earlier one fails, so all
                        ' header errors reach the log before the file is rejected.
                        If .SONo.Length > 20 Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine("Document Number exceded the maximum length of 20 characters")
                        End If

                        ' IsRecordExist also returns True when its query throws, so a failed
                        ' lookup is reported as a duplicate document.
                        If IsRecordExist(.SONo) = True Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Document {.SONo} already exist")
                        End If

                        If IsWarehouseExist(.WarehouseCode) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"WarehouseCode {.WarehouseCode} does not exist in WMS Location")
                        End If

                        ' FromLoc must pass both IsWarehouseExist and IsLocationExist, and each
                        ' failure writes its own message.
                        If IsWarehouseExist(.FromLoc) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Ship From Location {.FromLoc} does not exist in WMS Location")
                        End If

                        If IsLocationExist(.FromLoc) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Ship From Location {.FromLoc} does not exist")
                        End If

                        If IsLocationExist(.ShipToCode) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Ship To Location {.ShipToCode} does not exist")
                        End If

                        ' The line checks below look up the stock transit under this same document
                        ' number.
                        If IsTransitExist(.SONo) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock Transit {.SONo} does not exist")
                        End If

                    End With


                End If

                ' Reached with blnErr already set when the type, field-count or header checks
                ' failed; the Else branch then logs and rejects the file.
                If Not blnErr Then
                    Dim objStDetail As New AcStockTransferD_ZALVENIX
                    With objStDetail

                        .ShippedDt = stockTransferM.ShippedDt
                        ' A non-numeric item number or quantity fails the file. Convert.ToDecimal
                        ' reads the quantity using the current culture.
                        Try
                        .HostDetailNo = CType(Record(9).ToString, Integer)
                        .SKU = Record(10).ToString
                        .Fullname = Record(11).ToString
                        .ReceivedQty = Convert.ToDecimal(Record(12).ToString)
                        .UOM = Record(13).ToString
                        Catch ex As Exception
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect line format: {ex.Message}")
                            ' The buffered statements are dropped and the file moves to Err.
                            ' blnErr stays True, so nothing is saved after the loop.
                            strLOG.Clear()
                            AddToTaskLog(strFile, TotalCount, intRecCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), File.ReadAllText(strFile))
                            sr.Dispose()
                            MoveFile(strFile, TaskStatus.Err)
                            Exit While
                        End Try
                        .AcCompanyID = AcCompanyID
                        .UserID = "PROCESS MANAGER"

                        ' Compared case-sensitively, while the first type check ignores case. For
                        ' example, a header of "TRANSFER" followed by a line of "transfer" fails
                        ' here. For the first record the two always match, since the header came
                        ' from it.
                        If Record(0).ToString = stockTransferM.DocumentType Then
                            .DocumentType = stockTransferM.DocumentType
                        Else
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document Type: {Record(0).ToString}")
                        End If

                        ' Every line must repeat the header's document number, warehouse and
                        ' company exactly. Otherwise the whole file fails.
                        If Record(2).ToString = stockTransferM.SONo Then
                            .SONo = stockTransferM.SONo
                        Else
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Document No: {Record(2).ToString}")
                        End If

                        If Record(3).ToString = stockTransferM.WarehouseCode Then
                            .WarehouseCode = stockTransferM.WarehouseCode
                        Else
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {Record(3).ToString}")
                        End If

                        If Record(4).ToString = stockTransferM.CompanyCode Then
                            .CompanyCode = stockTransferM.CompanyCode
                        Else
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Incorrect Company Code: {Record(4).ToString}")
                        End If

                        If IsStockExist(.SKU, .UOM) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {.SKU} not found")
                        End If

                        ' A stock transit line must exist with this document number, item number,
                        ' SKU, UOM and company. No Try guards this query, so a database error
                        ' propagates out of DoSyncData through the Finally blocks and ends the
                        ' run.
                        If CheckSameStock(.SONo, .HostDetailNo, .SKU, .UOM) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Stock ID {.SKU} and UOM {.UOM} does not match in Stock Transit Document {.SONo} in Item No {.HostDetailNo}")
                        End If

                        ' The received quantity is checked against the remaining balance of that
                        ' same stock transit item.
                        If CheckBalanceQuantity("Stock Transit", .SONo, .HostDetailNo, .ReceivedQty) = False Then
                            blnErr = True
                            SyncStatus = SyncStatusEnum.Failed
                            SyncErrorLog.AppendLine($"Item Quantity exceeded Balance Quantity in Stock Transit Document {.SONo}, Item No {.HostDetailNo}")
                        End If


                        ' Totals grow line by line. For example, with a transit unit price of 2.5
                        ' and a received quantity of 4, DoRoundOffPrice gets 10 and its result is
                        ' added to TotalPrice. A failing line also adds to the totals, but the
                        ' document is then discarded.
                        stockTransferM.TotalCost += DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .ReceivedQty)
                        stockTransferM.TotalPrice += DoRoundOffPrice(GetMatchingItemPrice(.SONo, .HostDetailNo, .SKU, .UOM) * .ReceivedQty)

                        If Not blnErr Then
                            'Save To Line
                            Dim cmdDetail As New SymeTra(String.Format("EXEC [{0}] @TransferType#s, @DocumentNo#s, @HostHeaderNo#s, @CompanyCode#s, @ItemNo#n, @SKU#s, @Fullname#s, @ItemQuantity#n, @UOM#s, @AcCompanyID#s, @AcUserID#s", strStoreProcName_DetailData))

                            With objStDetail
                                cmdDetail.SetParameter("TransferType", TransferType, True)
                                cmdDetail.SetParameter("DocumentNo", .SONo, True)
                                ' No host header number is sent for this transfer type.
                                cmdDetail.SetParameter("HostHeaderNo", String.Empty, True)
                                cmdDetail.SetParameter("CompanyCode", .CompanyCode, True)
                                cmdDetail.SetParameter("ItemNo", .HostDetailNo)
                                cmdDetail.SetParameter("SKU", .SKU, True)
                                cmdDetail.SetParameter("Fullname", .Fullname, True)
                                cmdDetail.SetParameter("ItemQuantity", .ReceivedQty)
                                cmdDetail.SetParameter("UOM", .UOM, True)
                                cmdDetail.SetParameter("AcCompanyID", .AcCompanyID, True)
                                cmdDetail.SetParameter("AcUserID", .UserID, True)
                            End With
                            strLOG.AppendLine(cmdDetail.GenerateScript(False))

                            ' Only the success path reads the next line. Every failure path leaves
                            ' the loop, so a rejected file is never read to its end.
                            intHeaderRecNo = intHeaderRecNo + 1
                            strLine = sr.ReadLine 'Next Line'

                        Else
                            strLOG.Clear()
                            AddToTaskLog(strFile, TotalCount, intRecCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), File.ReadAllText(strFile))
                            sr.Dispose()
                            MoveFile(strFile, TaskStatus.Err)
                            Exit While
                        End If
                    End With

                Else
                    ' Handles records that failed the document type, field count or header checks
                    ' before any detail was built.
                    AddToTaskLog(strFile, TotalCount, intRecCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strLine), File.ReadAllText(strFile))
                    sr.Dispose()
                    MoveFile(strFile, TaskStatus.Err)
                    Exit While
                End If

            End While
            Finally
                ' Runs on every exit from the loop. StreamReader.Dispose may be called more than
                ' once with no further effect.
                sr.Dispose()
            End Try

            If Not blnErr Then
                ' An empty buffer means no line was accepted, for example when the first record
                ' was not TRANSFER or the company filter stopped reading. Such a file is left in
                ' place.
                If strLOG.Length > 0 Then

                    SetProgressText(String.Format("Saving Document {0} ...", stockTransferM.SONo))
                    Application.DoEvents()
                    myTransaction = myConnection.BeginTransaction()
                    Try
                    ' The master row is inserted first, then the detail batch runs, then the
                    ' posting procedure, all on myTransaction.
                    AddToDocumentMaster(stockTransferM)
                    ' All buffered EXEC statements are sent as one command text.
                    With New SqlClient.SqlCommand(strLOG.ToString, myConnection, myTransaction)
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600 '10 minutes
                        .ExecuteNonQuery()
                    End With

                    Dim strLogPost As New StringBuilder
                    ' Posting runs for the saved document number after its details, in the same
                    ' transaction.
                    With New SymeTra("EXEC dbo.pfPostStockTransfer @DocumentNo#s")
                        .SetParameter("DocumentNo", stockTransferM.SONo, True)
                        strLogPost.AppendLine(.GenerateScript(False))
                    End With

                    With New SqlClient.SqlCommand(strLogPost.ToString, myConnection, myTransaction)
                        .CommandType = CommandType.Text
                        .CommandTimeout = 600 '10 minutes
                        .ExecuteNonQuery()
                    End With
                    myTransaction.Commit()
                    Catch ex As Exception
                        ' The transaction's Connection is Nothing once it has been committed or
                        ' rolled back, so Rollback runs only while it is still pending. Rethrowing
                        ' leaves DoSyncData, closes the connection in the Finally, leaves this
                        ' file unmoved and skips the remaining files.
                        If myTransaction.Connection IsNot Nothing Then myTransaction.Rollback()
                        Throw
                    End Try

                    ' The success entry records zero errors and keeps the file's text before the
                    ' file moves to Processed.
                    AddToTaskLog(strFile, TotalCount, intRecCount, 0, String.Empty, File.ReadAllText(strFile))
                    sr.Dispose()
                    MoveFile(strFile, TaskStatus.Processed)

                End If
            End If

        Next

        Finally
            myConnection.Close()
        End Try
        ' Fills the progress bar once all files are handled.
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub


    ''' <summary>
    ''' Starts as True and becomes False only when the query returns no row. The swallowed exception
    ''' therefore leaves it True.
    ''' </summary>
    Private Function IsRecordExist(paramDocNum As String) As Boolean
        IsRecordExist = True

        Try
            Using myCmd As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransferM WHERE AcStockTransferMID = @AcStockTransferMID", myConnection)
                myCmd.SelectCommand.CommandType = CommandType.Text
                myCmd.SelectCommand.Parameters.AddWithValue("@AcStockTransferMID", paramDocNum)

                Dim myDt As New DataTable
                myCmd.Fill(myDt)

                If myDt.Rows.Count = 0 Then
                    IsRecordExist = False
                End If

            End Using
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Same pattern as IsRecordExist, but here a swallowed exception leaves True, so a failed query
    ''' lets the stock transit check pass.
    ''' </summary>
    Private Function IsTransitExist(paramDocNum As String) As Boolean
        IsTransitExist = True

        Try
            Using myCmd As New SqlClient.SqlDataAdapter("SELECT 1 AS Result FROM AcStockTransitM WHERE AcStockTransitMID = @AcStockTransitMID", myConnection)
                myCmd.SelectCommand.CommandType = CommandType.Text
                myCmd.SelectCommand.Parameters.AddWithValue("@AcStockTransitMID", paramDocNum)

                Dim myDt As New DataTable
                myCmd.Fill(myDt)

                If myDt.Rows.Count = 0 Then
                    IsTransitExist = False
                End If

            End Using
        Catch ex As Exception

        End Try

    End Function

    ''' <summary>
    ''' Starts as True and becomes False only when no matching row comes back from the generated
    ''' script.
    ''' </summary>
    Private Function CheckSameStock(paramDocNum As String, paramLineNum As Integer, paramStockID As String, paramUOMID As String) As Boolean
        CheckSameStock = True

        Dim scriptStockInfo As New SymeTra("SELECT 1 AS Result FROM AcStockTransitD WHERE AcStockTransitMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        scriptStockInfo.SetParameter("DocumentNo", paramDocNum, True)
        scriptStockInfo.SetParameter("ItemNo", paramLineNum)
        scriptStockInfo.SetParameter("AcStockID", paramStockID, True)
        scriptStockInfo.SetParameter("AcStockUOMID", paramUOMID, True)
        scriptStockInfo.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strScript As String = scriptStockInfo.GenerateScript(False)

        Using myCmd = New SqlClient.SqlDataAdapter(strScript, myConnection)
            myCmd.SelectCommand.CommandType = CommandType.Text
            Dim myDt = New DataTable
            myCmd.Fill(myDt)

            If myDt.Rows.Count = 0 Then
                CheckSameStock = False
            End If
        End Using

    End Function

    ''' <summary>
    ''' Returns 0 when no transit line matches, and ISNULL also turns a null price into 0. If
    ''' several rows match, the loop keeps the last row's price.
    ''' </summary>
    Private Function GetMatchingItemPrice(paramDocNum As String, paramLineNum As Integer, paramStockID As String, paramUOMID As String) As Decimal
        GetMatchingItemPrice = 0

        Dim scriptStockInfo As New SymeTra("SELECT ISNULL(ItemUnitPrice,0) AS ItemUnitPrice FROM AcStockTransitD WHERE AcStockTransitMID = @DocumentNo#s AND ItemNo = @ItemNo#n AND AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s AND AcCompanyID = @AcCompanyID#s")
        scriptStockInfo.SetParameter("DocumentNo", paramDocNum, True)
        scriptStockInfo.SetParameter("ItemNo", paramLineNum)
        scriptStockInfo.SetParameter("AcStockID", paramStockID, True)
        scriptStockInfo.SetParameter("AcStockUOMID", paramUOMID, True)
        scriptStockInfo.SetParameter("AcCompanyID", AcCompanyID, True)
        Dim strScript As String = scriptStockInfo.GenerateScript(False)

        Using myCmd = New SqlClient.SqlDataAdapter(strScript, myConnection)
            myCmd.SelectCommand.CommandType = CommandType.Text
            Dim myDt = New DataTable
            myCmd.Fill(myDt)

            For Each objRow As DataRow In myDt.Rows
                GetMatchingItemPrice = CDec(objRow.Item("ItemUnitPrice"))
            Next

        End Using

    End Function
    ''' <summary>
    ''' The command joins myTransaction because ADO.NET rejects commands on a connection with a
    ''' pending transaction unless they are enlisted. It must therefore run only after
    ''' BeginTransaction. The customer and the five user-defined fields are always sent empty.
    ''' </summary>
    Private Sub AddToDocumentMaster(paramStockTransferM As AcStockTransferM_ZALVENIX)

        Dim cmdMaster As New SqlClient.SqlCommand(strStoreProcName_MasterData, myConnection)
        With cmdMaster
            .CommandType = CommandType.StoredProcedure
            .CommandTimeout = 600 '10 minutes
            .Transaction = myTransaction

            With paramStockTransferM
                cmdMaster.Parameters.AddWithValue("DocumentNo", .SONo)
                cmdMaster.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
                cmdMaster.Parameters.AddWithValue("CompanyCode", .CompanyCode)
                cmdMaster.Parameters.AddWithValue("DocumentDate", .ShippedDt)
                cmdMaster.Parameters.AddWithValue("FromLoc", .FromLoc)
                cmdMaster.Parameters.AddWithValue("ToLoc", .ShipToCode)
                cmdMaster.Parameters.AddWithValue("SpecialInstruction", .SpecialInstruction)
                cmdMaster.Parameters.AddWithValue("CustomerID", String.Empty)
                cmdMaster.Parameters.AddWithValue("UserDef1", String.Empty)
                cmdMaster.Parameters.AddWithValue("UserDef2", String.Empty)
                cmdMaster.Parameters.AddWithValue("UserDef3", String.Empty)
                cmdMaster.Parameters.AddWithValue("UserDef4", String.Empty)
                cmdMaster.Parameters.AddWithValue("UserDef5", String.Empty)
                cmdMaster.Parameters.AddWithValue("TotalCost", .TotalCost)
                cmdMaster.Parameters.AddWithValue("TotalPrice", .TotalPrice)
                cmdMaster.Parameters.AddWithValue("FileName", .FileName)
                cmdMaster.Parameters.AddWithValue("AcCompanyID", AcCompanyID)
                cmdMaster.Parameters.AddWithValue("AcUserID", .UserID)

            End With

            .ExecuteNonQuery()

        End With

    End Sub

End Class
