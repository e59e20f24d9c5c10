' Imports stock takes from semicolon-separated *.ib files in ImportPath, one document per file.
' Lines are read in order: the first non-empty line fills the header and also becomes item 1, and
' every line is checked and turned into an EXEC statement added to a per-file script. Nothing is
' written while lines are read. Only when the whole file passes does one transaction insert the
' header, run the collected detail script and post the document, after which the file is logged
' and moved to Processed. Any failure logs only that file's messages and moves it to Err. The
' lookup helpers share myConnection, which DoSyncData opens and closes.
Imports System.Data.SqlClient
Imports DevExpress.XtraEditors
Imports System.IO
Imports System.Globalization
Imports System.Text


Public Class WMSBCSTaskRun_Import_Stock_Take
    Inherits WMSBCSTaskBase

    ''' <summary>
    ''' Replaced by a new connection each time DoSyncData runs; IsRecordExist and
    ''' AddToDocumentMaster use it, so they work only while DoSyncData holds it open.
    ''' </summary>
    Private myConnection As New SqlConnection
    ''' <summary>
    ''' Set just before the header insert; AddToDocumentMaster and the detail and post commands must
    ''' all carry it, because they run on a connection with an open transaction.
    ''' </summary>
    Private myTransaction As SqlTransaction
    ''' <summary>
    ''' The header procedure is called directly as a stored procedure, while the detail procedure's
    ''' name is only embedded in generated EXEC text.
    ''' </summary>
    Private strStoreProcName_MasterData As String = "pfDALVITOImportStockTakeM"
    Private strStoreProcName_DetailData As String = "pfDALVITOImportStockTakeD"

    Overrides Sub RunProcess(ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)

        MyBase.RunProcess(paramSyncTriggerMethod)

    End Sub

    Sub New()
        MyBase.New()
        ' Identifies this instance as the stock-take import task through the inherited
        ' AcWMSBCSTaskMID.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_IMP_STOCK_TAKE
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        ' The connection is opened outside the Try, and the outer Finally always closes it;
        ' exceptions still propagate to the caller.
        myConnection = New SqlConnection(myDBConnection.DBConnectionString)
        myConnection.Open()
        Try

        Dim strImportFile_Arr As String()
        ' Only top-level *.ib files are processed, in whatever order GetFiles returns them.
        strImportFile_Arr = Directory.GetFiles(ImportPath, "*.ib", System.IO.SearchOption.TopDirectoryOnly)
        If strImportFile_Arr.Length = 0 Then
            ' When there are no files, one task log entry is written with zero counts and
            ' Err_Msg_Import.
            AddToTaskLog(String.Empty, strImportFile_Arr.Length, 0, 0, Err_Msg_Import, String.Empty)
        End If
        For Each strImportFile As String In strImportFile_Arr
            ' Marks where this file's messages begin in the shared SyncErrorLog. For example, if
            ' 120 characters are already logged, the error paths log ToString(120, Length - 120),
            ' so this file gets only its own messages.
            Dim intErrorLogStart As Integer = SyncErrorLog.Length

            Dim blnError As Boolean = False
            Dim sbScript As New StringBuilder

            SetProgressText("Import Stock Take...")
            Dim intCount As Integer = 0
            ' The file is read once to count lines for the progress bar; intCount also counts
            ' blank lines, so the bar reaches this maximum.
            Dim intCountAll As Integer = File.ReadAllLines(strImportFile).Length
            pbarMaster.Properties.Maximum = intCountAll
            pbarMaster.Position = 0

            Dim myFileStream As New StreamReader(strImportFile, System.Text.Encoding.UTF8)
            Try
            Dim strFileLine As String
            Dim strFileColumnList As String()
            ' A value of 1 means the header has not been read yet; afterwards it is the next
            ' ItemNo.
            Dim intRowCount As Integer = 1

            'Read Header
            strFileLine = myFileStream.ReadLine()

            ' One header object per file, reused to check every later line and to accumulate the
            ' totals.
            Dim objAcStockTakeM As New AcStockTakeM
            Dim objAcStockTakeD As AcStockTakeD
            While Not strFileLine Is Nothing
                intCount = intCount + 1
                SetProgressText($"Import Stock Take [{intCount.ToString} / {intCountAll.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                If strFileLine = String.Empty Then
                    ' Before the header, blank lines leave the counter at 1, so the next non-empty
                    ' line is still read as the header. After the header, each blank line uses up
                    ' an item number: header, blank, data gives ItemNos 1 and 3.
                    If intRowCount <> 1 Then
                        intRowCount += 1
                    End If
                    strFileLine = myFileStream.ReadLine()
                Else
                    ' Each line needs at least nine fields (0-8). A shorter line rejects the
                    ' file.
                    strFileColumnList = strFileLine.Split(";")
                    If strFileColumnList.Length < 9 Then
                        blnError = True
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine($"Incorrect number of fields: {strFileColumnList.Length.ToString}")
                    ElseIf intRowCount = 1 Then 'Reading data from Header
                        ' The header line also falls through to the detail block below, so its
                        ' fields 5 to 8 become item 1.
                        With objAcStockTakeM
                            .DocumentType = strFileColumnList(0).ToString
                            .StockTakeNo = strFileColumnList(1).ToString
                            .WarehouseCode = strFileColumnList(2).ToString
                            .CompanyCode = strFileColumnList(3).ToString
                            ' Expects exactly 14 digits (year to seconds). On failure the date
                            ' becomes 1/1/1899 and the file is rejected.
                            If Not Date.TryParseExact(strFileColumnList(4).ToString, "yyyyMMddHHmmss", CultureInfo.CurrentCulture, 0, .DocDt) Then
                                .DocDt = #1/1/1899#
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"{"Incorrect Date format"} : {strFileColumnList(4).ToString}")
                            End If
                            ' Keeps the date only and rounds on the time of day: 13:30 becomes
                            ' midnight of the next day, while 11:59 becomes midnight of the same
                            ' day.
                            If .DocDt.TimeOfDay >= New TimeSpan(12, 0, 0) Then
                                .DocDt = .DocDt.AddDays(1).Date
                            Else
                                .DocDt = .DocDt.Date
                            End If
                            ' Totals start at zero and grow with each accepted line further down.
                            .TotalCost = 0
                            .TotalPrice = 0
                            .FileName = Path.GetFileNameWithoutExtension(strImportFile)
                            .UserID = "PROCESS MANAGER"

                            If IsImportFileByWMSCompanyCode = "Y" Then
                                ' With the company filter on, a file for another company leaves
                                ' the loop with no error and an empty script. It is then neither
                                ' saved, logged nor moved, and stays in the import folder.
                                If .CompanyCode <> WMSCompanyCode Then Exit While
                            End If

                            If .StockTakeNo.Length > 20 Then
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"StockTakeNo exceded the maximum length of 20 characters")
                            End If

                            ' IsRecordExist returns True when its query throws, so a lookup
                            ' failure also rejects the file as a duplicate.
                            If IsRecordExist(.StockTakeNo) = True Then
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Document {.StockTakeNo} already exist")
                            End If
                            If IsWarehouseExist(.WarehouseCode) = False Then
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"WarehouseCode {.WarehouseCode} does not exist")
                            End If

                        End With

                    End If

                    ' Reached for the header line too; any header error skips straight to the
                    ' rejection branch below.
                    If blnError = False Then
                        objAcStockTakeD = New AcStockTakeD
                        With objAcStockTakeD
                            .DocDt = objAcStockTakeM.DocDt
                            .ItemNo = intRowCount
                            .SKU = strFileColumnList(5).ToString
                            .Fullname = strFileColumnList(6).ToString
                            ' Decimal.TryParse reads the quantity with the current culture's
                            ' number format.
                            If Not Decimal.TryParse(strFileColumnList(7).ToString, .Qty) Then
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Quantity: {strFileColumnList(7).ToString}")
                            End If
                            .UOM = strFileColumnList(8).ToString
                            .AcCompanyID = AcCompanyID
                            .UserID = "PROCESS MANAGER"

                            ' On the header line these four checks always match. Every later line
                            ' must repeat the header's document type, number, warehouse and
                            ' company exactly.
                            If strFileColumnList(0).ToString = objAcStockTakeM.DocumentType Then
                                .DocumentType = objAcStockTakeM.DocumentType
                            Else
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Document Type: {strFileColumnList(0).ToString}")
                            End If
                            If strFileColumnList(1).ToString = objAcStockTakeM.StockTakeNo Then
                                .StockTakeNo = objAcStockTakeM.StockTakeNo
                            Else
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Document No: {strFileColumnList(1).ToString}")
                            End If
                            If strFileColumnList(2).ToString = objAcStockTakeM.WarehouseCode Then
                                .WarehouseCode = objAcStockTakeM.WarehouseCode
                            Else
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Warehouse Code: {strFileColumnList(2).ToString}")
                            End If
                            If strFileColumnList(3).ToString = objAcStockTakeM.CompanyCode Then
                                .CompanyCode = objAcStockTakeM.CompanyCode
                            Else
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Incorrect Company Code: {strFileColumnList(3).ToString}")
                            End If

                            If IsStockExist(.SKU, .UOM) = False Then
                                blnError = True
                                SyncStatus = SyncStatusEnum.Failed
                                SyncErrorLog.AppendLine($"Stock ID {.SKU} and UOM {.UOM} not found")
                            End If

                            ' Each line's cost times quantity is rounded before it is added, so
                            ' the header total is a sum of rounded line amounts, not a rounded
                            ' overall sum.
                            objAcStockTakeM.TotalCost += DoRoundOffPrice(GetStockCost(.SKU, .UOM) * .Qty)
                            objAcStockTakeM.TotalPrice += DoRoundOffPrice(GetItemPrice(.SKU, .UOM) * .Qty)

                        End With

                        If blnError = False Then
                            ' Builds one EXEC statement per line; the text is only collected here
                            ' and runs later inside the transaction.
                            Dim CommandDetail As New SymeTra($"EXEC [{strStoreProcName_DetailData}] @StockTakeNo#s, @CompanyCode#s, @ItemNo#n, @SKU#s, @Fullname#s, @Qty#n, @UOM#s, @AcCompanyID#s, @AcUserID#s")
                            With objAcStockTakeD
                                CommandDetail.SetParameter("StockTakeNo", .StockTakeNo, True)
                                CommandDetail.SetParameter("CompanyCode", .CompanyCode, True)
                                CommandDetail.SetParameter("ItemNo", .ItemNo)
                                CommandDetail.SetParameter("SKU", .SKU, True)
                                CommandDetail.SetParameter("Fullname", .Fullname, True)
                                CommandDetail.SetParameter("Qty", .Qty)
                                CommandDetail.SetParameter("UOM", .UOM, True)
                                CommandDetail.SetParameter("AcCompanyID", .AcCompanyID, True)
                                CommandDetail.SetParameter("AcUserID", .UserID, True)
                            End With
                            sbScript.AppendLine(CommandDetail.GenerateScript(False))

                            ' The counter advances and the next line is read only on success;
                            ' every failure path leaves the loop instead.
                            intRowCount += 1
                            strFileLine = myFileStream.ReadLine()
                        Else
                            ' Drops the statements already collected, so nothing from a rejected
                            ' file reaches the database.
                            sbScript.Clear()
                            ' Status 1 marks the failure. The log gets this file's slice of
                            ' SyncErrorLog, the offending line and the whole file text. The reader
                            ' is disposed first so its handle is released before MoveFile
                            ' relocates the file.
                            AddToTaskLog(strImportFile, intCountAll, intCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strFileLine), File.ReadAllText(strImportFile))
                            myFileStream.Dispose()
                            MoveFile(strImportFile, TaskStatus.Err)
                            Exit While
                        End If
                    Else
                        AddToTaskLog(strImportFile, intCountAll, intCount, 1, ErrorLog(SyncErrorLog.ToString(intErrorLogStart, SyncErrorLog.Length - intErrorLogStart), strFileLine), File.ReadAllText(strImportFile))
                        myFileStream.Dispose()
                        MoveFile(strImportFile, TaskStatus.Err)
                        Exit While
                    End If

                End If
            End While
            ' Nothing is saved if an error occurred or no line was collected, for example a file
            ' of only blank lines.
            If Not blnError AndAlso sbScript.Length > 0 Then
                SetProgressText($"Saving Document {objAcStockTakeM.StockTakeNo} ...")
                Application.DoEvents()
                ' The header insert, the detail batch and posting share one transaction, and
                ' commit happens only after posting succeeds.
                myTransaction = myConnection.BeginTransaction()
                AddToDocumentMaster(objAcStockTakeM)

                Dim myCommandInsertDetail As New SqlCommand(sbScript.ToString, myConnection, myTransaction) With {
                    .CommandType = CommandType.Text,
                    .CommandTimeout = 600
                }
                ' All detail statements run as a single batch, with up to 600 seconds allowed.
                myCommandInsertDetail.ExecuteNonQuery()


                Dim sbScriptPost As New StringBuilder
                ' Posts the stock take by its number once the header and lines are in place.
                Dim CommandPost As New SymeTra("EXEC dbo.pfPostStockTake @DocumentNo#s")
                CommandPost.SetParameter("DocumentNo", objAcStockTakeM.StockTakeNo, True)
                sbScriptPost.AppendLine(CommandPost.GenerateScript(False))

                Dim myCommandPost As New SqlCommand(sbScriptPost.ToString, myConnection, myTransaction) With {
                    .CommandType = CommandType.Text,
                    .CommandTimeout = 600
                }
                myCommandPost.ExecuteNonQuery()
                myTransaction.Commit()


                ' The success entry (status 0) is written only after commit, and the file moves to
                ' Processed only after that.
                AddToTaskLog(strImportFile, intCountAll, intCount, 0, String.Empty, File.ReadAllText(strImportFile))
                myFileStream.Dispose()
                MoveFile(strImportFile, TaskStatus.Processed)

            End If
            Finally
                ' Repeats the dispose so the reader is released on every path; a StreamReader
                ' accepts repeated Dispose calls.
                myFileStream.Dispose()
            End Try

        Next

        Finally
            myConnection.Close()
        End Try

        ' Fills the bar after all files, however many of them were accepted.
        pbarMaster.Position = pbarMaster.Properties.Maximum

    End Sub

    ''' <summary>
    ''' Looks up the stock take number as AcStockTakeMID. Any row means it exists; oRet starts True,
    ''' so an exception leaves the answer as existing.
    ''' </summary>
    Private Function IsRecordExist(ByVal paramDocNum As String) As Boolean
        Dim oRet = True

        Try
            Using da As New SqlDataAdapter("SELECT 1 AS Result FROM AcStockTakeM WHERE AcStockTakeMID = @AcStockTakeMID", myConnection)
                da.SelectCommand.CommandType = CommandType.Text
                da.SelectCommand.Parameters.AddWithValue("@AcStockTakeMID", paramDocNum)

                Dim dt = New DataTable

                da.Fill(dt)
                If dt.Rows.Count = 0 Then
                    oRet = False
                End If

            End Using

        Catch ex As Exception

        End Try

        Return oRet
    End Function

    ''' <summary>
    ''' Sends every header field except DocumentType to the header procedure. It must run after
    ''' BeginTransaction, because the command is enlisted in myTransaction.
    ''' </summary>
    Private Sub AddToDocumentMaster(ByVal paramStockTakeM As AcStockTakeM)
        Dim myCommand As New SqlCommand(strStoreProcName_MasterData, myConnection, myTransaction) With {
            .CommandType = CommandType.StoredProcedure,
            .CommandTimeout = 600
        }

        With paramStockTakeM
            myCommand.Parameters.AddWithValue("StockTakeNo", .StockTakeNo)
            myCommand.Parameters.AddWithValue("WarehouseCode", .WarehouseCode)
            myCommand.Parameters.AddWithValue("CompanyCode", .CompanyCode)
            myCommand.Parameters.AddWithValue("DocDt", .DocDt)
            myCommand.Parameters.AddWithValue("TotalCost", .TotalCost)
            myCommand.Parameters.AddWithValue("TotalPrice", .TotalPrice)
            myCommand.Parameters.AddWithValue("FileName", .FileName)
            myCommand.Parameters.AddWithValue("AcUserID", .UserID)
        End With

        myCommand.ExecuteNonQuery()
    End Sub

End Class
