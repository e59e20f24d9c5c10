' Copies payment term rows from the parent database into the branch database. DoSyncData fills a
' DataTable from a select procedure on ParentDBConnectionString, passing IsUpdateOnly "Y" and the
' date from GetLastSyncDateByType. It then opens DBConnectionString once and calls an
' add-or-update procedure for each row, updating progress as it goes. Errors in either phase set
' SyncStatus to Failed and are appended to SyncErrorLog instead of being thrown.
Option Explicit On

Imports System.Data.SqlClient

Public Class SyncAcTerm
    Inherits SmartSyncBase

    Sub New()
        ' Selects the AcTerm sync kind in the inherited AcClientSocketSyncID.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcTerm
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
            Using adp As New SqlClient.SqlDataAdapter("pfSyncIMSAcTermSelect", conn)
                adp.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600-second timeout for the select.
                adp.SelectCommand.CommandTimeout = 10 * 60
                With adp.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The cutoff date from GetLastSyncDateByType is passed with IsUpdateOnly "Y".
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
            SetProgressText("Sync Term...")
            Dim currentRow As Integer = 0
            Dim maxRow As Integer = dt.Rows.Count
            pbarMaster.Properties.Maximum = maxRow
            pbarMaster.Position = 0
            connMaster.Open()
            ' One shared connection serves all rows. The first exception abandons the remaining
            ' terms, and earlier ones stay written without a transaction.
            For Each dr As DataRow In dt.Rows
                currentRow += 1
                ' The fourth of twelve terms shows "[4 / 12]".
                SetProgressText(String.Format("Sync Term [{0} / {1}]...", currentRow.ToString, maxRow.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()
                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcTermAddNewUpdateExists", connMaster)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 10 * 60
                    With cmd.Parameters


                        .AddWithValue("AcTermID", dr("AcTermID").ToString)
                        .AddWithValue("AcTermDesc", dr("AcTermDesc").ToString)
                        ' TermDays goes through Convert.ToInt32, which throws on DBNull and so
                        ' ends the loop.
                        .AddWithValue("TermDays", Convert.ToInt32(dr("TermDays")))
                        .AddWithValue("CreateBy", dr("CreateBy").ToString)
                        ' Convert.ToDateTime throws on a null date in the same way.
                        .AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                        .AddWithValue("EditBy", dr("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))

                    End With
                    ' Each call adds or updates one term, as the procedure decides.
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' The message is kept on the instance; callers read SyncStatus and SyncErrorLog.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            connMaster.Close()
        End Try
    End Sub

End Class
