' Copies customer invoices from a SQL Server database into the accounting system through the COM
' server object MyComServer. DoSyncData fills a table of invoice headers from a stored procedure.
' Then, reusing the same connection, it handles each header in turn: it reads the header's detail
' lines, deletes any SL_IV document with the same number through DoDeleteTransactionByDocumentNo
' and DoDelete_SL_IV, rebuilds the invoice with its lines, and records the upload through a second
' stored procedure. Failures are logged to the inherited SyncErrorLog and mark SyncStatus as
' Failed. Progress is shown on the shared pbarMaster bar.
Imports System.Data.SqlClient

Public Class SQLAccountingTaskRun_Upload_Customer_Invoice
    Inherits SQLAccountingTaskBase

    Public Overrides Sub RunProcess(ByRef paramComServer As Object, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)
    End Sub

    Sub New()
        ' The task ID set here is sent to the header-selecting stored procedure as AcSQLAccTaskID.
        Me.AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER_INVOICE
    End Sub

    Protected Overloads Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Init Datatable
        Dim dt As DataTable = New DataTable
        ' One connection serves both phases. It is closed after the header fill, reopened for the
        ' loop, and disposed only in the last Finally.
        Dim scn As SqlConnection = New SqlConnection(myDBConnection.DBConnectionString)
        Try
            scn.Open()
            Using dad As SqlDataAdapter = New SqlDataAdapter("pfSyncSQLAccAcCusInvoiceMSelect", scn)
                dad.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is 600 seconds. The same value is used for every command in this
                ' class.
                dad.SelectCommand.CommandTimeout = 600
                With dad.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", Me.AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType())
                End With
                dad.Fill(dt)
            End Using

        Catch ex As Exception
            ' A failed header fill is logged but does not stop the method, so the loop below runs
            ' over whatever dt holds.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            scn.Close()
        End Try

        'Begin Sync Process
        Try
            scn.Open()

            SetProgressText("Sync Customer Invoice...")
            Dim ProcessCountIndex As Integer = 0
            Dim ProcessCountTtl As Integer = dt.Rows.Count
            ' The bar's maximum equals the row count, and the position rises by one per row. For
            ' example, 3 rows give positions 1, 2 and 3, so the bar ends full.
            pbarMaster.Properties.Maximum = ProcessCountTtl
            pbarMaster.Position = 0

            For Each row As DataRow In dt.Rows
                ProcessCountIndex += 1
                SetProgressText(String.Format("Sync Customer Invoice [{0} / {1}]...", ProcessCountIndex.ToString(), ProcessCountTtl.ToString()))
                pbarMaster.Position += 1
                ' DoEvents lets the UI repaint and respond while this long loop runs on the UI
                ' thread.
                Application.DoEvents()

                Try
                    ' Everything inside this Try is per invoice. An exception here skips the rest
                    ' of this invoice, and the loop moves on to the next row.
                    Dim strDocumentNo As String = row("AcCusInvoiceMID").ToString()
                    Dim strDocumentProject As String = row("AcLocationID").ToString()
                    Dim strCompanyId = row("AcCompanyID").ToString()
                    Dim strCustomerCode As String = row("AcCustomerID").ToString()
                    ' Customer codes longer than 10 characters keep only their last 10. For
                    ' example, "ABCDEFGHIJKL" (12 characters) becomes "CDEFGHIJKL".
                    If strCustomerCode.Length > 10 Then strCustomerCode = strCustomerCode.Substring(strCustomerCode.Length - 10)
                    Dim strCustomerName As String = row("AcCustomerName").ToString()
                    Dim strAgentCode As String = row("AcSalesmanID").ToString()
                    ' Convert.ToDateTime throws on a DBNull date, which sends this invoice to the
                    ' per-row Catch.
                    Dim dtDocumentDate As Date = Convert.ToDateTime(row("DocumentDate"))
                    Dim strDocumentRemark As String = row("DocumentRemark").ToString()

                    Dim strShipToAttention As String = row("ShipToAttention").ToString()
                    Dim strShipToAddress1 As String = row("ShipToAddress1").ToString()
                    Dim strShipToAddress2 As String = row("ShipToAddress2").ToString()
                    Dim strShipToAddress3 As String = row("ShipToAddress3").ToString()
                    Dim strShipToAddress4 As String = row("ShipToAddress4").ToString()
                    Dim strShipToPhone As String = row("ShipToPhone1").ToString()
                    Dim strShipToFax As String = row("ShipToFax").ToString()

                    SetProgressText(String.Format("Sync Customer Invoice: {0} [{1} / {2}]...", strDocumentNo, ProcessCountIndex.ToString(), ProcessCountTtl.ToString()))
                    Application.DoEvents()

                    'Get SQL Invoice Detail
                    Dim dtDetail As DataTable = New DataTable
                    ' Detail lines are read in ItemNo order, and ItemNo becomes each line's Seq
                    ' below.
                    Using dadDtl As SqlDataAdapter = New SqlDataAdapter("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @DocumentNo ORDER BY ItemNo", scn)
                        dadDtl.SelectCommand.CommandType = CommandType.Text
                        dadDtl.SelectCommand.CommandTimeout = 600
                        dadDtl.SelectCommand.Parameters.AddWithValue("DocumentNo", strDocumentNo)
                        dadDtl.Fill(dtDetail)
                    End Using

                    'Remove existing invoice
                    Me.DoDeleteTransactionByDocumentNo(strDocumentNo)

                    ' The invoice with this number has just been deleted, so FindKeyByRef normally
                    ' finds nothing and a new document is built. If a key is still found, the
                    ' rebuild is skipped, but the upload record below is still written.
                    Dim MainBizObj As Object = MyComServer.BizObjects.Find("SL_IV")
                    Dim MainDataSet As Object = MainBizObj.DataSets.Find("MainDataSet")
                    Dim cdsDocDetail As Object = MainBizObj.DataSets.Find("cdsDocDetail")

                    Dim DocKey As Object = MainBizObj.FindKeyByRef("DocNo", strDocumentNo)
                    ' FindKeyByRef returns DBNull when no document has this DocNo, and only that
                    ' case builds a new invoice.
                    If IsDBNull(DocKey) Then
                        ' New() starts a blank document. The header fields are set on MainDataSet
                        ' before any detail line is appended.
                        MainBizObj.[New]()
                        'Main DataSet (Header Case)
                        MainDataSet.FindField("DocKey").value = -1
                        MainDataSet.FindField("DocNo").AsString = strDocumentNo
                        MainDataSet.FindField("DocDate").value = dtDocumentDate
                        MainDataSet.FindField("PostDate").value = dtDocumentDate
                        MainDataSet.FindField("Code").AsString = strCustomerCode
                        MainDataSet.FindField("CompanyName").AsString = strCustomerName
                        MainDataSet.FindField("ATTENTION").AsString = strShipToAttention
                        MainDataSet.FindField("Address1").AsString = strShipToAddress1
                        MainDataSet.FindField("Address2").AsString = strShipToAddress2
                        MainDataSet.FindField("Address3").AsString = strShipToAddress3
                        MainDataSet.FindField("Address4").AsString = strShipToAddress4
                        MainDataSet.FindField("Phone1").AsString = strShipToPhone
                        MainDataSet.FindField("Fax1").AsString = strShipToFax
                        MainDataSet.FindField("Description").AsString = strDocumentRemark
                        MainDataSet.FindField("Project").AsString = strDocumentProject
                        MainDataSet.FindField("Agent").AsString = strAgentCode
                        MainDataSet.FindField("DOCREF1").AsString = "Smart-Acc DynaMod"

                        'Detail DataSet (Item in Detail Case)
                        For Each rowDtl As DataRow In dtDetail.Rows
                            ' Only the exact text "Y" counts as tax inclusive. Any other value,
                            ' including "y" or an empty field, takes the exclusive branch.
                            Dim IsTaxInclusive = (rowDtl("ItemIsGSTInclusive").ToString().Equals("Y"))
                            ' Each line follows the same pattern: Append opens a new detail
                            ' record, the fields are set, and Post commits it.
                            cdsDocDetail.Append()
                            cdsDocDetail.FindField("DtlKey").value = -1
                            cdsDocDetail.FindField("DocKey").value = -1
                            cdsDocDetail.FindField("Seq").value = Convert.ToInt32(rowDtl("ItemNo"))
                            cdsDocDetail.FindField("Description").AsString = rowDtl("ItemRemark1").ToString()
                            cdsDocDetail.FindField("Qty").AsFloat = Convert.ToDecimal(rowDtl("ItemQuantity"))
                            cdsDocDetail.FindField("Tax").AsString = rowDtl("AcTaxID").ToString()
                            ' The rate is sent as text with a percent sign. For example, an
                            ' ItemGSTPercent of 6 gives "6%".
                            cdsDocDetail.FindField("TaxRate").AsString = String.Format("{0}%", rowDtl("ItemGSTPercent").ToString())
                            cdsDocDetail.FindField("ItemCode").AsString = rowDtl("AcStockID").ToString()
                            cdsDocDetail.FindField("UOM").AsString = rowDtl("AcStockUOMID").ToString()

                            Dim decDiscount_Inc As Decimal = Convert.ToDecimal(rowDtl("ItemDiscountAmountWithGST"))
                            Dim decDiscount_NoInc As Decimal = Convert.ToDecimal(rowDtl("ItemDiscountAmountWithoutGST"))

                            ' The tax mode picks which source columns feed UnitPrice, Disc and
                            ' Amount. TaxAmt comes from ItemGSTAmount in both branches.
                            If IsTaxInclusive = True Then
                                cdsDocDetail.FindField("TaxInclusive").value = 1
                                cdsDocDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(rowDtl("ItemUnitPriceWithGST"))

                                ' A nonzero discount is sent as the column's own text. For
                                ' example, 5.50 gives "5.50", while 0 gives an empty string.
                                If (decDiscount_Inc <> 0) Then cdsDocDetail.FindField("Disc").AsString = rowDtl("ItemDiscountAmountWithGST").ToString() Else cdsDocDetail.FindField("Disc").AsString = String.Empty
                                cdsDocDetail.FindField("TaxAmt").AsFloat = Convert.ToDecimal(rowDtl("ItemGSTAmount"))
                                cdsDocDetail.FindField("Amount").AsFloat = Convert.ToDecimal(rowDtl("ItemTotalPriceWithGST"))
                            Else
                                cdsDocDetail.FindField("TaxInclusive").value = 0
                                cdsDocDetail.FindField("UnitPrice").AsFloat = Convert.ToDecimal(rowDtl("ItemUnitPriceWithoutGST"))

                                If (decDiscount_NoInc <> 0) Then cdsDocDetail.FindField("Disc").AsString = rowDtl("ItemDiscountAmountWithoutGST").ToString() Else cdsDocDetail.FindField("Disc").AsString = String.Empty
                                cdsDocDetail.FindField("TaxAmt").AsFloat = Convert.ToDecimal(rowDtl("ItemGSTAmount"))
                                cdsDocDetail.FindField("Amount").AsFloat = Convert.ToDecimal(rowDtl("ItemTotalPriceWithoutGST"))
                            End If

                            ' The header's location ID fills both Project and Location on every
                            ' line.
                            cdsDocDetail.FindField("Project").AsString = strDocumentProject
                            cdsDocDetail.FindField("Location").AsString = strDocumentProject
                            cdsDocDetail.Post()
                        Next

                        'Finally, save it, and close it to release resources
                        MainBizObj.Save()
                        MainBizObj.close()
                    End If

                    'Update SQLAcc Upload Customer Invoice
                    Using cmd As SqlCommand = New SqlCommand("pfSyncSQLAccAcSQLAccUploadCusInvoiceAddNewUpdateExists", scn)
                        ' This runs for every invoice that reaches this point, whether it was
                        ' rebuilt or found already present.
                        cmd.CommandType = CommandType.StoredProcedure
                        cmd.CommandTimeout = 600
                        With cmd.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                            .AddWithValue("AcUserID", SyncBy)
                        End With
                        cmd.ExecuteNonQuery()
                    End Using
                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    ' The logged document number is taken from AcCusInvoiceMID, the same value
                    ' used as DocNo above.
                    SyncErrorLog.AppendLine(String.Format("Failed to upload document: {0}", row("AcCusInvoiceMID").ToString()))
                    SyncErrorLog.AppendLine(ex.Message)

                    ' After any failure on this invoice, the upload record for this document and
                    ' project is deleted. An exception thrown here escapes to the outer Catch,
                    ' which ends the loop for all remaining rows.
                    Using ncmd As SqlCommand = New SqlCommand("DELETE AcSQLAccUploadCusInvoice WHERE DocumentNo = @DocumentNo AND AcSQLAccProjectMID = @AcSQLAccProjectMID", scn)
                        ncmd.CommandType = CommandType.Text
                        ncmd.CommandTimeout = 600
                        With ncmd.Parameters
                            .AddWithValue("DocumentNo", row("DocumentNo").ToString())
                            .AddWithValue("AcSQLAccProjectMID", Me.AcSQLAccProjectMID)
                        End With
                        ncmd.ExecuteNonQuery()
                    End Using
                End Try

            Next
        Catch ex As Exception
            ' This outer Catch is reached when the connection cannot be reopened or when the
            ' per-row Catch itself throws.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Dispose closes and releases the connection in both the success and failure paths.
            scn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Deletion by document number currently covers only SL_IV documents.
    ''' </summary>
    Private Sub DoDeleteTransactionByDocumentNo(ByVal strDocumentNo As String)
        Call Me.DoDelete_SL_IV(strDocumentNo)
    End Sub

    Private Sub DoDelete_SL_IV(ByVal strDocumentNo As String)
        Dim dt As DataTable = Nothing
        Dim errMsg As String = String.Empty

        ' The lookup goes through MySQLAccountingManager rather than the SqlConnection, because it
        ' queries the accounting system's own SL_IV table.
        Dim myCommand As SymeTra = New SymeTra("SELECT DocKey FROM SL_IV WHERE DocNo = @DocumentNo#s")
        myCommand.SetParameter("DocumentNo", strDocumentNo, True)
        ' errMsg receives any error text from the query but is not read afterwards.
        dt = MySQLAccountingManager.DoQueryToDatatable(myCommand.GenerateScript(False), errMsg)

        ' Every DocKey returned is deleted, so duplicates of the same DocNo are all removed. An
        ' empty result deletes nothing.
        For Each dr As DataRow In dt.Rows

            Dim BizObj As Object = MyComServer.BizObjects.Find("SL_IV")
            ' The business object is loaded by DocKey before Delete, and closed after each
            ' deletion.
            BizObj.Params.Find("DocKey").Value = dr("DocKey").ToString()
            BizObj.Open()
            BizObj.Delete()
            BizObj.Close()

        Next
    End Sub
End Class
