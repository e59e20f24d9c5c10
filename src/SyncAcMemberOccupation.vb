' Copies member occupation records from the parent database into the local database. After the
' base step, DoSyncData reads rows from the parent with a stored procedure keyed on the
' sub-company ID and this type's last sync date, buffering them in a DataTable. It then opens the
' local connection and passes each buffered row to a write procedure, updating the progress text
' and bar per row. Failures in either phase set SyncStatus to Failed and append the message to
' SyncErrorLog rather than propagating.
Imports DevExpress.Office.Utils
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Newtonsoft.Json.Linq
Imports BoostApiSDK
Imports DevExpress.XtraEditors
Imports System.IO.Compression

Public Class SyncAcMemberOccupation
    Inherits SmartSyncBase

    ''' <summary>
    ''' Adds nothing beyond the base run.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' The constructor only assigns the member occupation sync ID.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcMemberOccupation
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable()
        Dim myParentDBConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ' The parent connection is opened only for the read and closed before any local write
            ' begins.
            myParentDBConn.Open()
            Using adapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcMemberOccupationSelect", myParentDBConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' GetLastSyncDateByType supplies the cutoff passed with this read.
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                adapter.Fill(dt)
            End Using

        Catch ex As Exception
            ' Only the message is logged; the DataTable keeps whatever rows were loaded before the
            ' failure.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myParentDBConn.Close()
        End Try

        Dim myDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Member Occupation...")
            Dim c As Integer = 0
            ' m is fixed before the loop and reused in every progress message.
            Dim m As Integer = dt.Rows.Count

            pbarMaster.Properties.Maximum = m
            pbarMaster.Position = 0

            ' Opened once and shared by every per-row command in the loop.
            myDBConn.Open()

            For Each row As DataRow In dt.Rows
                c += 1
                SetProgressText(String.Format("Sync Member Occupation [{0} / {1}]...", c.ToString, m.ToString))

                pbarMaster.Position += 1
                ' Processes queued UI messages so the window keeps responding during a long loop.
                Application.DoEvents()

                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcMemberOccupationAddNewUpdateExists", myDBConn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600

                    With cmd.Parameters
                        .AddWithValue("AcMemberOccupationID", row("AcMemberOccupationID").ToString)
                        ' A null description arrives as an empty string through ToString.
                        .AddWithValue("AcMemberOccupationDesc", row("AcMemberOccupationDesc").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' Both date columns must hold values; DBNull makes Convert.ToDateTime
                        ' throw and stops the remaining rows.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        ' Stamp is converted to Int32, so a non-numeric or null value also ends
                        ' the loop.
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            ' Rows already sent remain in the local database because each command commits
            ' independently.
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myDBConn.Close()
        End Try

    End Sub

End Class
