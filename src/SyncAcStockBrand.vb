''' <summary>
''' Copies stock brand rows from the parent database into the database behind DBConnectionString.
''' DoSyncData fills dtHeader through the parent's select procedure, using the sub-company ID, the
''' update-only flag and the base class's last sync date. It then opens a second connection and
''' sends every row, including its matrix brand stock ID and barcode, to an add-or-update procedure.
''' The progress label and bar move once per row, and exceptions in either phase mark SyncStatus as
''' Failed and go to SyncErrorLog.
''' </summary>
Public Class SyncAcStockBrand
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockBrand
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtHeader As New DataTable

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using ad As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockBrandSelect", conn)
                ad.SelectCommand.CommandType = CommandType.StoredProcedure
                ad.SelectCommand.CommandTimeout = 600
                With ad.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", Me.myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                ad.Fill(dtHeader)
            End Using
        Catch ex As Exception
            Me.SyncStatus = SmartSyncBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' If the read fails, dtHeader stays empty and the write phase below runs with zero
            ' rows.
            conn.Close()
        End Try

        Dim otherConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Stock Brand...")
            Dim iSeq As Integer = 0
            Dim maxMaster As Integer = dtHeader.Rows.Count
            pbarMaster.Properties.Maximum = maxMaster
            pbarMaster.Position = 0

            otherConn.Open()
            For Each dr1 As DataRow In dtHeader.Rows
                iSeq += 1
                ' With 4 rows the label steps from [1 / 4] to [4 / 4], because iSeq is raised
                ' before the text is built.
                Me.SetProgressText($"Sync Stock Brand [{iSeq.ToString} / {maxMaster.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                Using comm As New SqlClient.SqlCommand("pfSyncIMSAcStockBrandAddNewUpdateExists", otherConn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.CommandTimeout = 600
                    With comm.Parameters
                        .AddWithValue("AcStockBrandID", dr1("AcStockBrandID").ToString)
                        .AddWithValue("AcStockBrandDesc", dr1("AcStockBrandDesc").ToString)
                        .AddWithValue("CreateBy", dr1("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr1("CreateDate")))
                        .AddWithValue("EditBy", dr1("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr1("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr1("Stamp")))
                        ' The matrix fields use ToString, so a null value becomes an empty string
                        ' instead of failing the way a null date does.
                        .AddWithValue("MatrixBrandStockID", dr1("MatrixBrandStockID").ToString)
                        .AddWithValue("MatrixBrandBarcode", dr1("MatrixBrandBarcode").ToString)
                    End With
                    ' No transaction is opened here, so if a row fails, earlier rows remain
                    ' written and the rest are skipped.
                    comm.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            Me.SyncStatus = SmartSyncBase.SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            otherConn.Close()
        End Try
    End Sub
End Class
