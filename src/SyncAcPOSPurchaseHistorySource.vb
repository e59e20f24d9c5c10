' Replaces the local POS purchase history source table with rows read from the parent database.
' DoSyncData runs the base step, then fills a DataTable from a parent stored procedure filtered by
' sub-company ID and last sync date. On the local connection it truncates the target table first
' and only then writes each fetched row through a stored procedure, so the local table ends up
' holding exactly the rows written in this run. Errors in either phase mark SyncStatus as Failed
' and are logged to SyncErrorLog.
Imports DevExpress.Office.Utils
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Newtonsoft.Json.Linq
Imports BoostApiSDK
Imports DevExpress.XtraEditors
Imports System.IO.Compression

Public Class SyncAcPOSPurchaseHistorySource
    Inherits SmartSyncBase

    ''' <summary>
    ''' Delegates unchanged to the base run.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' Sets the POS purchase history source sync ID, the only difference from a default
        ' instance.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.POSPurHistorySource
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable()
        Dim myParentDBConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            myParentDBConn.Open()
            Using adapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcPOSPurchaseHistorySourceSelect", myParentDBConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The cutoff comes from GetLastSyncDateByType, so the rows fetched depend on
                    ' that date.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                adapter.Fill(dt)
            End Using

        Catch ex As Exception
            ' The message is logged and execution falls through to the truncate-and-write phase.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myParentDBConn.Close()
        End Try

        Dim myDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync POS Purchase History Source...")
            Dim c As Integer = 0
            Dim m As Integer = dt.Rows.Count

            pbarMaster.Properties.Maximum = m
            pbarMaster.Position = 0

            myDBConn.Open()

            ' The truncate runs once the local connection opens, whatever the number of fetched
            ' rows; with zero rows, including after a failed read, the table is left empty.
            Using cmdTruncate As New SqlClient.SqlCommand("TRUNCATE TABLE AcPOSPurchaseHistorySource", myDBConn)
                cmdTruncate.CommandType = CommandType.Text
                ' No timeout is set here, so the command default applies.
                cmdTruncate.ExecuteNonQuery()
            End Using

            ' Every row is re-inserted after the truncate; if the loop stops partway, the table
            ' keeps only the rows before the stopping point.
            For Each row As DataRow In dt.Rows
                c += 1
                SetProgressText(String.Format("Sync POS Purchase History Source [{0} / {1}]...", c.ToString, m.ToString))

                pbarMaster.Position += 1
                ' Gives the UI a chance to repaint the progress bar between rows.
                Application.DoEvents()

                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcPOSPurchaseHistorySourceAddNewUpdateExists", myDBConn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600

                    With cmd.Parameters
                        .AddWithValue("AcPOSPurchaseHistorySourceID", row("AcPOSPurchaseHistorySourceID").ToString)
                        .AddWithValue("AcPOSPurchaseHistorySourceDesc", row("AcPOSPurchaseHistorySourceDesc").ToString)
                        ' DatabaseName and the other text fields pass through ToString, so DBNull
                        ' becomes an empty string.
                        .AddWithValue("DatabaseName", row("DatabaseName").ToString)
                        .AddWithValue("IsActive", row("IsActive").ToString)

                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' A DBNull date throws here, aborting the loop with the table partly
                        ' refilled.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        ' Stamp is sent as text here, not converted to Int32.
                        .AddWithValue("Stamp", row("Stamp").ToString)

                        ' These two customization fields are read like the others, so both columns
                        ' must exist in the fetched result or the row lookup throws.
                        .AddWithValue("IsEnableCustomizeScript", row("IsEnableCustomizeScript").ToString)
                        .AddWithValue("CustomizeScriptName", row("CustomizeScriptName").ToString)


                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' Only the exception message is kept; the truncate is not undone, since no transaction
            ' wraps it.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myDBConn.Close()
        End Try

    End Sub

End Class
