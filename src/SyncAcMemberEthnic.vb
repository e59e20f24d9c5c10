''' <summary>
''' Copies member ethnic rows from the parent database into the database behind DBConnectionString,
''' in two phases that share only the dtHeader table. The read phase calls the parent's select
''' procedure with the sub-company ID, IsUpdateOnly "Y" and the last sync date. The write phase
''' opens the second connection and sends each row to an add-or-update procedure, updating the
''' progress label and bar as it goes. Both phases catch their own exceptions, mark SyncStatus
''' Failed and log the message, so the method itself returns normally.
''' </summary>
Public Class SyncAcMemberEthnic
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        Me.AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcMemberEthnic
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dtHeader As New DataTable

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using ad As New SqlClient.SqlDataAdapter("pfSyncIMSAcMemberEthnicSelect", conn)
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
            conn.Close()
        End Try

        Dim otherConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Member Ethnic...")
            Dim iSeq As Integer = 0
            Dim maxMaster As Integer = dtHeader.Rows.Count
            pbarMaster.Properties.Maximum = maxMaster
            ' Maximum is the row count, so an empty read sets it to 0 and the loop body never
            ' runs.
            pbarMaster.Position = 0

            otherConn.Open()
            For Each dr1 As DataRow In dtHeader.Rows
                iSeq += 1
                ' With 2 rows the label reads [1 / 2] and then [2 / 2], since iSeq is incremented
                ' first.
                Me.SetProgressText($"Sync Member Ethnic [{iSeq.ToString} / {maxMaster.ToString}]...")
                pbarMaster.Position += 1
                Application.DoEvents()

                Using comm As New SqlClient.SqlCommand("pfSyncIMSAcMemberEthnicAddNewUpdateExists", otherConn)
                    comm.CommandType = CommandType.StoredProcedure
                    comm.CommandTimeout = 600
                    With comm.Parameters
                        ' Text columns go through ToString, so a DBNull value arrives as an empty
                        ' string rather than raising an error.
                        .AddWithValue("AcMemberEthnicID", dr1("AcMemberEthnicID").ToString)
                        .AddWithValue("AcMemberEthnicDesc", dr1("AcMemberEthnicDesc").ToString)
                        .AddWithValue("CreateBy", dr1("CreateBy").ToString)
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr1("CreateDate")))
                        .AddWithValue("EditBy", dr1("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr1("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr1("Stamp")))
                    End With
                    ' No transaction is opened in this method, so a failure stops the loop, keeps
                    ' the rows already written and skips the rest.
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
