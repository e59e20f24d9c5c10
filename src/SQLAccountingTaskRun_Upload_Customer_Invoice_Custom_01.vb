''' <summary>
''' Uploads customer invoices from the local SQL Server database into the accounting system through
''' the COM server held by the base class. DoSyncData first fills a header table from a stored
''' procedure, then reopens the same connection and walks the rows one by one. For each header it
''' loads the detail lines, deletes any accounting documents that already carry that number, builds
''' a new SL_IV document with its lines when none is found, and records the upload with a second
''' stored procedure. Errors never stop the run on their own: they set SyncStatus to Failed and
''' append to SyncErrorLog, and a failed document also has its upload record deleted. A progress bar
''' and text track each row.
''' </summary>
Public Class SQLAccountingTaskRun_Upload_Customer_Invoice_Custom_01
    Inherits SQLAccountingTaskBase


    Public Overrides Sub RunProcess(ByRef paramComServer As Object, ByVal paramSyncTriggerMethod As SyncTriggerMethodEnum)
        ' Adds nothing to the base behaviour.
        MyBase.RunProcess(paramComServer, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        MyBase.New()
        AcSQLAccTaskID = SQLAccountingTaskEnum.SQLACC_UPLOAD_CUSTOMER_INVOICE_CUSTOM_01
    End Sub


    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable
        Dim cn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try

            cn.Open()

            ' Whatever rows the procedure returns must carry every column read from dr in the
            ' loop; the flag "Y" and the date from GetLastSyncDateByType are passed unchanged.
            Using da As New SqlClient.SqlDataAdapter("pfSyncSQLAccAcCusInvoiceMSelect", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, so a slow procedure may run ten minutes before it fails.
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                    .AddWithValue("AcSQLAccTaskID", AcSQLAccTaskID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                da.Fill(dt)
            End Using

        Catch ex As Exception
            ' A failed fetch leaves dt empty, so the loop below runs zero times and only the
            ' connection open and dispose happen.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cn.Close()
        End Try

        Try

            cn.Open()

            SetProgressText("Sync Customer Invoice...")
            Dim intRecNo As Integer = 0

            Dim intTotalRec As Integer = dt.Rows.Count
            ' The maximum equals the row count and each pass adds one, so with 25 headers the bar
            ' ends exactly at 25.
            pbarMaster.Properties.Maximum = intTotalRec
            pbarMaster.Position = 0

            For Each dr As DataRow In dt.Rows

                intRecNo += 1

                SetProgressText(String.Format("Sync Customer Invoice [{0} / {1}]...", intRecNo.ToString, intTotalRec.ToString))
                pbarMaster.Position += 1
                ' The loop runs on the calling thread; DoEvents lets the form repaint and show the
                ' new text between documents.
                Application.DoEvents()

                ' Each document has its own handler, so one bad invoice is logged and the loop
                ' moves on to the next.
                Try

                    Dim strDocumentNo As String = dr("AcCusInvoiceMID").ToString
                    Dim strProject As String = dr("AcLocationID").ToString
                    Dim strCompanyID As String = dr("AcCompanyID").ToString
                    Dim strCustomerID As String = dr("AcCustomerID").ToString
                    ' Only the last ten characters are kept, so a 12-character code "ABCDEFGHIJKL"
                    ' becomes "CDEFGHIJKL"; shorter codes pass unchanged.
                    If strCustomerID.Length > 10 Then
                        strCustomerID = strCustomerID.Substring(strCustomerID.Length - 10)
                    End If
                    Dim strCustomerName As String = dr("AcCustomerName").ToString
                    Dim strAgent = dr("AcSalesmanID").ToString
                    Dim dtDocDate As Date = Convert.ToDateTime(dr("DocumentDate"))
                    Dim strRemark As String = dr("DocumentRemark").ToString

                    Dim strShipToAttention As String = dr("ShipToAttention").ToString
                    Dim strShipToAddress1 As String = dr("ShipToAddress1").ToString
                    Dim strShipToAddress2 As String = dr("ShipToAddress2").ToString
                    Dim strShipToAddress3 As String = dr("ShipToAddress3").ToString
                    Dim strShipToAddress4 As String = dr("ShipToAddress4").ToString
                    Dim strShipToPhone1 As String = dr("ShipToPhone1").ToString
                    Dim strShipToFax As String = dr("ShipToFax").ToString

                    Me.SetProgressText(String.Format("Sync Customer Invoice: {0} [{1} / {2}]...", strDocumentNo, intRecNo.ToString, intTotalRec.ToString))
                    Application.DoEvents()

                    Dim dtDetail As New DataTable
                    Using da As New SqlClient.SqlDataAdapter("SELECT * FROM AcCusInvoiceD WHERE AcCusInvoiceMID = @DocumentNo ORDER BY ItemNo", cn)
                        da.SelectCommand.CommandType = CommandType.Text
                        da.SelectCommand.CommandTimeout = 600
                        da.SelectCommand.Parameters.AddWithValue("DocumentNo", strDocumentNo)
                        da.Fill(dtDetail)
                    End Using

                    DoDeleteTransactionByDocumentNo(strDocumentNo)

                    Dim MyBizObject As Object = MyComServer.BizObjects.Find("SL_IV")
                    Dim DocumentDataSet As Object = MyBizObject.DataSets.Find("MainDataSet")
                    Dim DocumentDetailDataSet = MyBizObject.DataSets.Find("cdsDocDetail")

                    If IsDBNull(MyBizObject.FindKeyByRef("DocNo", strDocumentNo)) Then

                        MyBizObject.[New]()

                        DocumentDataSet.FindField("DocKey").value = -1
                        DocumentDataSet.FindField("DocNo").AsString = strDocumentNo
                        DocumentDataSet.FindField("DocDate").value = dtDocDate
                        ' PostDate is given the document date.
                        DocumentDataSet.FindField("PostDate").value = dtDocDate

                        DocumentDataSet.FindField("Code").AsString = strCustomerID
                        DocumentDataSet.FindField("CompanyName").AsString = strCustomerName
                        DocumentDataSet.FindField("ATTENTION").AsString = strShipToAttention
                        DocumentDataSet.FindField("Address1").AsString = strShipToAddress1
                        DocumentDataSet.FindField("Address2").AsString = strShipToAddress2
                        DocumentDataSet.FindField("Address3").AsString = strShipToAddress3
                        DocumentDataSet.FindField("Address4").AsString = strShipToAddress4
                        DocumentDataSet.FindField("Phone1").AsString = strShipToPhone1
                        DocumentDataSet.FindField("Fax1").AsString = strShipToFax

                        DocumentDataSet.FindField("Description").AsString = strRemark

                        DocumentDataSet.FindField("Project").AsString = strProject
                        DocumentDataSet.FindField("Agent").AsString = strAgent

                        ' Every uploaded invoice carries this fixed text in DOCREF1.
                        DocumentDataSet.FindField("DOCREF1").AsString = "Smart-Acc DynaMod"

                        For Each drDetail As DataRow In dtDetail.Rows

                            ' Only the exact text "Y" counts as inclusive; "y", an empty value or
                            ' null fall to the exclusive branch.
                            Dim blnIsGSTInclusive As Boolean = drDetail("ItemIsGSTInclusive").ToString.Equals("Y")

                            DocumentDetailDataSet.Append()
                            DocumentDetailDataSet.FindField("DtlKey").value = -1
                            DocumentDetailDataSet.FindField("DocKey").value = -1
                            DocumentDetailDataSet.FindField("Seq").value = Convert.ToInt32(drDetail("ItemNo"))

                            DocumentDetailDataSet.FindField("Description").AsString = drDetail("ItemRemark1").ToString
                            DocumentDetailDataSet.FindField("Qty").AsFloat = Convert.ToDecimal(drDetail("ItemQuantity"))

                            DocumentDetailDataSet.FindField("ItemCode").AsString = drDetail("AcStockID").ToString
                            DocumentDetailDataSet.FindField("UOM").AsString = drDetail("AcStockUOMID").ToString

                            Dim curItemDiscountAmountWithGST As Decimal = Convert.ToDecimal(drDetail("ItemDiscountAmountWithGST"))
                            Dim curItemDiscountAmountWithoutGST As Decimal = Convert.ToDecimal(drDetail("ItemDiscountAmountWithoutGST"))

                            ' Both branches write the same five fields: the inclusive branch uses
                            ' the with-GST price, discount and total with TaxInclusive 1, the
                            ' exclusive one the without-GST values with 0; TaxAmt comes from
                            ' ItemGSTAmount either way.
                            If blnIsGSTInclusive Then

                                DocumentDetailDataSet.FindField("TaxInclusive").value = 1

                                DocumentDetailDataSet.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drDetail("ItemUnitPriceWithGST"))
                                ' A zero discount is written as an empty string rather than "0";
                                ' any other amount goes in as the column's text form.
                                If curItemDiscountAmountWithGST <> 0 Then
                                    DocumentDetailDataSet.FindField("Disc").AsString = drDetail("ItemDiscountAmountWithGST").ToString
                                Else
                                    DocumentDetailDataSet.FindField("Disc").AsString = String.Empty
                                End If

                                DocumentDetailDataSet.FindField("TaxAmt").AsFloat = Convert.ToDecimal(drDetail("ItemGSTAmount"))
                                DocumentDetailDataSet.FindField("Amount").AsFloat = Convert.ToDecimal(drDetail("ItemTotalPriceWithGST"))

                            Else

                                DocumentDetailDataSet.FindField("TaxInclusive").value = 0

                                DocumentDetailDataSet.FindField("UnitPrice").AsFloat = Convert.ToDecimal(drDetail("ItemUnitPriceWithoutGST"))
                                If curItemDiscountAmountWithoutGST <> 0 Then
                                    DocumentDetailDataSet.FindField("Disc").AsString = drDetail("ItemDiscountAmountWithoutGST").ToString
                                Else
                                    DocumentDetailDataSet.FindField("Disc").AsString = String.Empty
                                End If

                                DocumentDetailDataSet.FindField("TaxAmt").AsFloat = Convert.ToDecimal(drDetail("ItemGSTAmount"))
                                DocumentDetailDataSet.FindField("Amount").AsFloat = Convert.ToDecimal(drDetail("ItemTotalPriceWithoutGST"))

                            End If

                            ' Both Project and Location take the header's AcLocationID value.
                            DocumentDetailDataSet.FindField("Project").AsString = strProject
                            DocumentDetailDataSet.FindField("Location").AsString = strProject

                            ' Post commits this line to the detail dataset before the next Append
                            ' starts another.
                            DocumentDetailDataSet.Post()

                        Next

                        ' Save writes header and all posted lines together; if it throws, the
                        ' catch handles the whole document.
                        MyBizObject.Save()
                        MyBizObject.close()

                    End If

                    ' Marks the document as uploaded for this project, stamped with SyncBy as the
                    ' user.
                    Using cm As New SqlClient.SqlCommand("pfSyncSQLAccAcSQLAccUploadCusInvoiceAddNewUpdateExists", cn)
                        cm.CommandType = CommandType.StoredProcedure
                        cm.CommandTimeout = 600
                        With cm.Parameters
                            .AddWithValue("DocumentNo", strDocumentNo)
                            .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                            .AddWithValue("AcUserID", SyncBy)
                        End With
                        cm.ExecuteNonQuery()
                    End Using


                Catch ex As Exception
                    SyncStatus = SyncStatusEnum.Failed
                    SyncErrorLog.AppendLine(String.Format("Failed to upload document: {0}", dr("AcCusInvoiceMID").ToString))
                    SyncErrorLog.AppendLine(ex.Message)

                    Using cm As New SqlClient.SqlCommand("DELETE AcSQLAccUploadCusInvoice WHERE DocumentNo = @DocumentNo AND AcSQLAccProjectMID = @AcSQLAccProjectMID", cn)
                        cm.CommandType = CommandType.Text
                        cm.CommandTimeout = 600
                        With cm.Parameters
                            ' This key comes from the row's DocumentNo column.
                            .AddWithValue("DocumentNo", dr("DocumentNo").ToString)
                            .AddWithValue("AcSQLAccProjectMID", AcSQLAccProjectMID)
                        End With
                        cm.ExecuteNonQuery()
                    End Using

                End Try

            Next

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cn.Dispose()
        End Try


    End Sub

    ''' <summary>
    ''' Delegates to the SL_IV delete.
    ''' </summary>
    Private Sub DoDeleteTransactionByDocumentNo(ByVal strDocumentNo As String)
        Call DoDelete_SL_IV(strDocumentNo)
    End Sub

    Private Sub DoDelete_SL_IV(ByVal strDocumentNo As String)
        Dim dtResult As DataTable = Nothing
        Dim strErrorMsg As String = String.Empty

        ' Every accounting document with this DocNo is found, so duplicates are all deleted; no
        ' match means nothing is deleted.
        Dim MyCommand As New SymeTra("SELECT DocKey FROM SL_IV WHERE DocNo = @DocumentNo#s")
        MyCommand.SetParameter("DocumentNo", strDocumentNo, True)
        dtResult = MySQLAccountingManager.DoQueryToDatatable(MyCommand.GenerateScript(False), strErrorMsg)
        For Each dr As DataRow In dtResult.Rows
            Dim MyBizObject As Object = MyComServer.BizObjects.Find("SL_IV")
            ' Each key is loaded by setting the DocKey parameter and calling Open, then removed
            ' with Delete and closed before the next one.
            MyBizObject.Params.Find("DocKey").Value = dr("DocKey").ToString
            MyBizObject.Open()
            MyBizObject.Delete()
            MyBizObject.Close()

        Next

    End Sub


End Class
