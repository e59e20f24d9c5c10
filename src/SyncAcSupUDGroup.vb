' Copies supplier user-defined group rows from the parent database into the branch database.
' DoSyncData fills a DataTable from a select procedure on ParentDBConnectionString, passing
' IsUpdateOnly "Y" and the date from GetLastSyncDateByType. It then opens DBConnectionString once
' and calls an add-or-update procedure for each row, updating progress text and the bar. Either
' phase records a failure in SyncStatus and SyncErrorLog instead of throwing.
Option Explicit On

Imports System.Data.SqlClient

Public Class SyncAcSupUDGroup
    Inherits SmartSyncBase

    Sub New()
        ' Selects the AcSupUDGroup sync kind for the inherited members.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcSupUDGroup
    End Sub

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()
        Dim dt As New DataTable

        Dim conn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            conn.Open()
            Using adp As New SqlClient.SqlDataAdapter("pfSyncIMSAcSupUDGroupSelect", conn)
                adp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600-second timeout for the select.
                adp.SelectCommand.CommandTimeout = 10 * 60
                With adp.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The cutoff date comes from GetLastSyncDateByType and is paired with
                    ' IsUpdateOnly "Y" in the select procedure.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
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
            SetProgressText("Sync Supplier UD Group...")
            Dim currentRow As Integer = 0
            Dim maxRow As Integer = dt.Rows.Count
            pbarMaster.Properties.Maximum = maxRow
            pbarMaster.Position = 0
            connMaster.Open()
            ' All rows share one connection. The first failing row aborts the rest, and rows
            ' written earlier stay, with no transaction around them.
            For Each dr As DataRow In dt.Rows
                currentRow += 1
                ' Row 2 of 5 shows "[2 / 5]", and the bar moves one step per row.
                SetProgressText(String.Format("Sync Supplier UD Group [{0} / {1}]...", currentRow.ToString, maxRow.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()
                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcSupUDGroupAddNewUpdateExists", connMaster)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 10 * 60
                    With cmd.Parameters


                        ' DBNull becomes an empty string through ToString.
                        .AddWithValue("AcSupUDGroupID", dr("AcSupUDGroupID").ToString)
                        .AddWithValue("AcSupUDGroupDesc", dr("AcSupUDGroupDesc").ToString)
                        .AddWithValue("CreateBy", dr("CreateBy").ToString)
                        ' Convert.ToDateTime and Convert.ToInt32 throw on DBNull, so missing dates
                        ' or Stamp end the loop through the Catch.
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                        .AddWithValue("EditBy", dr("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))

                    End With
                    ' Each call writes one row; the procedure decides whether to insert or update.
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
