' Copies stock barcode rows from the parent database into the branch database in two phases.
' DoSyncData first fills a DataTable from a select procedure on ParentDBConnectionString, tagging
' the request with a fresh session GUID and the parent company ID. It then opens
' DBConnectionString once and calls an add-or-update procedure for each row while advancing the
' progress bar. Both phases report errors by setting SyncStatus to Failed and appending to
' SyncErrorLog instead of throwing. RunProcess only defers to the base implementation.
Option Explicit On

Imports System.Data.SqlClient

Public Class SyncAcStockBarcode
    Inherits SmartSyncBase

    ''' <summary>
    ''' Tags this instance as the StockBarcode sync kind through the inherited AcClientSocketSyncID.
    ''' </summary>
    Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockBarcode
    End Sub

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step runs before anything is read, so it comes first.
        MyBase.DoSyncData()
        Dim dt As New DataTable
        ' A new GUID is made on each run, so every select call carries its own session ID.
        Dim newSessionID As String = Guid.NewGuid.ToString
        Dim acCompanyID As String = GetParentCompanyID()

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using adp As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockBarcodeSelect", conn)
                adp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 10 * 60 gives a 600-second timeout for a select that may return many rows.
                adp.SelectCommand.CommandTimeout = 10 * 60
                With adp.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketIMSID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcSessionID", newSessionID)
                    .AddWithValue("AcCompanyID", acCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                End With
                adp.Fill(dt)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            conn.Close()
        End Try

        Dim connMaster As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Stock Multi Barcode...")
            Dim currentRow As Integer = 0
            Dim maxRow As Integer = dt.Rows.Count
            pbarMaster.Properties.Maximum = maxRow
            pbarMaster.Position = 0
            connMaster.Open()
            ' One open connection serves every row. An exception in any row ends the loop, and
            ' rows written before it stay, because no transaction wraps them.
            For Each dr As DataRow In dt.Rows
                currentRow += 1
                ' For example, the third of ten rows shows "[3 / 10]".
                SetProgressText(String.Format("Sync Stock Multi Barcode [{0} / {1}]...", currentRow.ToString, maxRow.ToString))
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the progress text and bar between database calls.
                Application.DoEvents()
                Using cmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockBarcodeAddNewUpdateExists", connMaster)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 10 * 60
                    With cmd.Parameters

                        ' ToString turns DBNull into an empty string, so null text columns arrive
                        ' as empty strings rather than nulls.
                        .AddWithValue("AcStockBarcodeID", dr("AcStockBarcodeID").ToString)
                        ' The company comes from the branch connection, not from the source row,
                        ' so every copied barcode is filed under BranchAcCompanyID.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AcStockID", dr("AcStockID").ToString)
                        .AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString)
                        .AddWithValue("Barcode", dr("Barcode").ToString)

                        .AddWithValue("CreateBy", dr("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull, so a row without a date stops the
                        ' loop through the Catch below.
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                        .AddWithValue("EditBy", dr("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            connMaster.Close()
        End Try
    End Sub

End Class
