''' <summary>
''' Brings salesman group rows from the parent database into the database behind DBConnectionString.
''' DoSyncData fills dtHeader from the parent's select procedure, passing the sub-company ID, the
''' update-only flag and the base class's last sync date. It then walks the table on a second
''' connection and hands each row to an add-or-update procedure. The progress text and bar advance
''' once per row, and any exception in either phase sets SyncStatus to Failed and adds its message
''' to SyncErrorLog.
''' </summary>
Public Class SyncAcSalesmanGroup
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcSalesmanGroup
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtHeader As New DataTable

        ' Reads go to the parent database, while the later writes use DBConnectionString on a
        ' separate connection.
        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using ad As New SqlClient.SqlDataAdapter("pfSyncIMSAcSalesmanGroupSelect", conn)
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
            ' Close sits in Finally, so the connection is released on both success and failure.
            conn.Close()
        End Try

        Dim otherConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Salesman Group...")
            Dim iSeq As Integer = 0
            Dim maxMaster As Integer = dtHeader.Rows.Count
            ' Maximum equals the row count, so after the last row Position equals Maximum; for
            ' example, 5 rows move it from 0 to 5.
            pbarMaster.Properties.Maximum = maxMaster
            pbarMaster.Position = 0

            otherConn.Open()
            For Each dr1 As DataRow In dtHeader.Rows
                iSeq += 1
                Me.SetProgressText($"Sync Salesman Group [{iSeq.ToString} / {maxMaster.ToString}]...")
                pbarMaster.Position += 1
                ' DoEvents keeps the form responsive between rows, so the label and bar repaint
                ' during the loop.
                Application.DoEvents()

                Using comm As New SqlClient.SqlCommand("pfSyncIMSAcSalesmanGroupAddNewUpdateExists", otherConn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.CommandTimeout = 600
                    With comm.Parameters
                        .AddWithValue("AcSalesmanGroupID", dr1("AcSalesmanGroupID").ToString)
                        .AddWithValue("AcSalesmanGroupDesc", dr1("AcSalesmanGroupDesc").ToString)
                        .AddWithValue("CreateBy", dr1("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr1("CreateDate")))
                        .AddWithValue("EditBy", dr1("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr1("EditDate")))
                        ' A null or non-numeric Stamp makes Convert.ToInt32 throw, which skips the
                        ' remaining rows.
                        .AddWithValue("Stamp", Convert.ToInt32(dr1("Stamp")))
                    End With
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
