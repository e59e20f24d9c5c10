''' <summary>
''' Replaces stock BOM rows in the database behind DBConnectionString with the rows read from the
''' parent database. DoSyncData fills dtHeader from the parent's select procedure for this
''' sub-company and the parent company ID, with no last sync date. It then takes each distinct
''' AcStockID and AcStockUOMID pair, deletes the existing BOM rows for that pair under
''' BranchAcCompanyID, and inserts the parent's rows again through an add-or-update procedure.
''' Errors in either phase set SyncStatus to Failed and are logged to SyncErrorLog.
''' </summary>
Public Class SyncAcStockBOM

    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockBOM
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtHeader As New DataTable

        Dim sIVJAcTranDocNo As String = System.Guid.NewGuid.ToString

        ' The parent company ID filters the read, but the inserts below use BranchAcCompanyID
        ' instead, so copied rows are stored under the branch company.
        Dim strAcCompanyID As String = Me.GetParentCompanyID

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using ad As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockBOMSelect", conn)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.CommandTimeout = 600
                With ad.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketSubCompID", Me.myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", strAcCompanyID)
                    ' Unlike the other sync classes, this one passes no LastSyncDate, and the
                    ' sub-company parameter is named AcClientSocketSubCompID.
                    .AddWithValue("IsUpdateOnly", "Y")
                End With
                ad.Fill(dtHeader)
            End Using
        Catch ex As Exception
            Me.SyncStatus = SmartSyncBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            conn.Close()
        End Try

        Dim otherConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Stock BOM...")
            Dim iSeq As Integer = 0
            Dim maxMaster As Integer = dtHeader.Rows.Count
            pbarMaster.Properties.Maximum = maxMaster
            pbarMaster.Position = 0

            otherConn.Open()

            'delete off first
            Using dv As New DataView(dtHeader)
                ' ToTable(True, ...) keeps one row per distinct pair; for example, header rows (A,
                ' PCS), (A, PCS) and (B, BOX) give two pairs.
                Dim dt As DataTable = dv.ToTable(True, "AcStockID", "AcStockUOMID")
                For Each dRow1 As DataRow In dt.Rows
                    ' Deleting before inserting means BOM lines dropped in the parent disappear
                    ' here too, but only for pairs that still have at least one row in dtHeader;
                    ' pairs absent from the read are left untouched.
                    Using comm As New SqlClient.SqlCommand("DELETE AcStockBOM WHERE AcCompanyID = @AcCompanyID AND AcStockID = @AcStockID AND AcStockUOMID = @AcStockUOMID", otherConn)
                        comm.CommandType = CommandType.Text
                        comm.CommandTimeout = 600
                        With comm.Parameters
                            .AddWithValue("@AcCompanyID", myDBConnection.BranchAcCompanyID)
                            .AddWithValue("@AcStockID", dRow1("AcStockID").ToString)
                            .AddWithValue("@AcStockUOMID", dRow1("AcStockUOMID").ToString)
                            comm.ExecuteNonQuery()
                        End With
                    End Using

                    Dim oExclusiveCommandBuilder As New SymeTra("AcStockID = @AcStockID#s AND AcStockUOMID = @AcStockUOMID#s")
                    oExclusiveCommandBuilder.SetParameter("AcStockID", dRow1("AcStockID").ToString, True)
                    oExclusiveCommandBuilder.SetParameter("AcStockUOMID", dRow1("AcStockUOMID").ToString, True)

                    ' The generated filter picks this pair's rows out of dtHeader, so in the
                    ' example the pair (A, PCS) finds its two rows.
                    Dim foundRows() As DataRow = dtHeader.Select(oExclusiveCommandBuilder.GenerateScript(False))

                    'insert new from parent
                    For Each dr1 As DataRow In foundRows
                        ' iSeq counts across all pairs, and because the pairs split the header
                        ' rows between them, it ends at maxMaster.
                        iSeq += 1
                        Me.SetProgressText($"Sync Stock BOM [{iSeq.ToString} / {maxMaster.ToString}]...")
                        pbarMaster.Position += 1
                        Application.DoEvents()

                        Using comm As New SqlClient.SqlCommand("pfSyncSubCompAcStockBOMAddNewUpdateExists", otherConn)
                            comm.CommandType = CommandType.StoredProcedure
                            comm.CommandTimeout = 600
                            With comm.Parameters
                                .AddWithValue("AcStockBOMID", dr1("AcStockBOMID").ToString)
                                ' AcCompanyID comes from the branch, not from the parent row,
                                ' which matches the key used by the delete above.
                                .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                                .AddWithValue("AcStockID", dr1("AcStockID").ToString)
                                .AddWithValue("AcStockUOMID", dr1("AcStockUOMID").ToString)
                                .AddWithValue("BOMAcStockID", dr1("BOMAcStockID").ToString)
                                .AddWithValue("BOMAcStockUOMID", dr1("BOMAcStockUOMID").ToString)
                                .AddWithValue("BOMQuantity", Convert.ToDecimal(dr1("BOMQuantity")))
                                .AddWithValue("CreateBy", dr1("CreateBy").ToString)
                                .AddWithValue("CreateDate", Convert.ToDateTime(dr1("CreateDate")))
                                .AddWithValue("EditBy", dr1("EditBy").ToString)
                                .AddWithValue("EditDate", Convert.ToDateTime(dr1("EditDate")))
                                .AddWithValue("Stamp", Convert.ToInt32(dr1("Stamp")))
                            End With
                            ' A failure here stops all remaining pairs, and no transaction spans
                            ' the delete and the inserts, so a pair that was deleted but only
                            ' partly reinserted stays that way.
                            comm.ExecuteNonQuery()
                        End Using
                    Next
                Next
            End Using
        Catch ex As Exception
            Me.SyncStatus = SmartSyncBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            otherConn.Close()
        End Try
    End Sub
End Class
