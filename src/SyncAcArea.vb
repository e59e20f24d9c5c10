' Copies area records from the parent database into this company's database. The first phase runs
' the selection procedure on the parent connection and fills a DataTable. The second phase runs
' the add-or-update procedure once per row on the local connection, advancing the shared progress
' bar. Each phase catches its own errors, marks the sync as failed and logs the message, so the
' second phase still runs.
Imports SmartAccLibrary
Imports System
Imports System.Data
Imports System.Data.SqlClient

Public Class SyncAcArea
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        MyBase.New()
        ' Tells the base class which sync type this instance performs.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcArea
    End Sub
    Protected Overrides Sub DoSyncData()
        ' The base setup runs before any data is read.
        MyBase.DoSyncData()

        Dim dt As New DataTable
        Dim cn As New SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            cn.Open()
            Using da As New SqlClient.SqlDataAdapter("pfSyncIMSAcAreaSelect", cn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The procedure receives the last sync date for this sync type together with
                    ' the update-only flag.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                da.Fill(dt)
            End Using
        Catch ex As Exception
            ' dt stays empty or partly filled, and the loop below processes only those rows.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cn.Close()
        End Try

        Dim cnSC As New SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Area...")
            Dim recCounter As Integer = 0
            Dim recMax As Integer = dt.Rows.Count
            ' The bar's maximum equals the row count, so 40 rows move the position from 0 to 40.
            pbarMaster.Properties.Maximum = recMax
            pbarMaster.Position = 0
            cnSC.Open()
            For Each row As DataRow In dt.Rows
                recCounter += 1
                SetProgressText(String.Format("Sync Area [{0} / {1}]...", recCounter.ToString, recMax.ToString))
                pbarMaster.Position += 1
                ' Lets the form repaint and respond while the loop runs on the UI thread.
                Windows.Forms.Application.DoEvents()
                ' Each row gets a new command, and all of them share the one open connection.
                Using ocmd As New SqlCommand("pfSyncIMSAcAreaAddNewUpdateExists", cnSC)
                    With ocmd
                        .CommandType = CommandType.StoredProcedure
                        .CommandTimeout = 600
                        With .Parameters
                            .AddWithValue("AcAreaID", row.Item("AcAreaID").ToString)
                            .AddWithValue("AcAreaDesc", row.Item("AcAreaDesc").ToString)
                            .AddWithValue("CreateBy", row.Item("CreateBy").ToString)
                            ' An exception on any row ends the loop, and rows already written stay
                            ' written.
                            .AddWithValue("CreateDate", Convert.ToDateTime(row.Item("CreateDate")))
                            .AddWithValue("EditBy", row.Item("EditBy").ToString)
                            .AddWithValue("EditDate", Convert.ToDateTime(row.Item("EditDate")))
                            .AddWithValue("Stamp", Convert.ToInt32(row.Item("Stamp")))
                        End With
                        .ExecuteNonQuery()
                    End With
                End Using
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            cnSC.Close()
        End Try

    End Sub
End Class
