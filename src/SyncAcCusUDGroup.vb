''' <summary>
''' Syncs customer UD group rows from the parent database to the database behind DBConnectionString.
''' DoSyncData reads rows through the parent's select procedure, keyed by this connection's
''' sub-company ID and the base class's last sync date. It then writes them one at a time through an
''' add-or-update procedure on a second connection. Errors in either step go to SyncStatus and
''' SyncErrorLog instead of being thrown, and the write step still runs after a failed read, finding
''' zero rows.
''' </summary>
Public Class SyncAcCusUDGroup
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcCusUDGroup
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtHeader As New DataTable

        ' The read uses ParentDBConnectionString and the write uses DBConnectionString, so each
        ' phase holds its own connection and closes it in its own Finally block.
        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using ad As New SqlClient.SqlDataAdapter("pfSyncIMSAcCusUDGroupSelect", conn)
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
            ' Close runs even if Open threw, and closing a connection that never opened has no
            ' effect.
            conn.Close()
        End Try

        Dim otherConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Customer UD Group...")
            Dim iSeq As Integer = 0
            Dim maxMaster As Integer = dtHeader.Rows.Count
            pbarMaster.Properties.Maximum = maxMaster
            pbarMaster.Position = 0

            otherConn.Open()
            For Each dr1 As DataRow In dtHeader.Rows
                iSeq += 1
                Me.SetProgressText($"Sync Customer UD Group [{iSeq.ToString} / {maxMaster.ToString}]...")
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint the label and bar between rows while this loop
                ' holds the thread.
                Application.DoEvents()

                Using comm As New SqlClient.SqlCommand("pfSyncIMSAcCusUDGroupAddNewUpdateExists", otherConn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.CommandTimeout = 600
                    With comm.Parameters
                        .AddWithValue("AcCusUDGroupID", dr1("AcCusUDGroupID").ToString)
                        .AddWithValue("AcCusUDGroupDesc", dr1("AcCusUDGroupDesc").ToString)
                        .AddWithValue("CreateBy", dr1("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr1("CreateDate")))
                        .AddWithValue("EditBy", dr1("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr1("EditDate")))
                        ' Convert.ToInt32 throws on a null or non-numeric Stamp, which ends the
                        ' loop through the Catch below.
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
