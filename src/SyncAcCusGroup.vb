' Copies customer group records from the parent database into the local database. DoSyncData runs
' the base step first. It then loads rows from the parent through a stored procedure, filtered by
' the sub-company ID and the last sync date for this type. Each row is then sent, one command at a
' time, to a second stored procedure on the local connection, and the progress bar advances as it
' goes. Either phase records a failure in SyncStatus and SyncErrorLog instead of throwing, and the
' write phase still runs after a failed read.
Imports DevExpress.Office.Utils
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports Newtonsoft.Json.Linq
Imports BoostApiSDK
Imports DevExpress.XtraEditors
Imports System.IO.Compression

Public Class SyncAcCusGroup
    Inherits SmartSyncBase

    ''' <summary>
    ''' Only delegates to the base implementation.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()
        ' The constructor's only work is tagging the instance with the customer group sync ID.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcCusGroup
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable()
        Dim myParentDBConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            myParentDBConn.Open()
            Using adapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcCusGroupSelect", myParentDBConn)
                adapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds, the same limit later given to each per-row command.
                adapter.SelectCommand.CommandTimeout = 600
                With adapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    ' IsUpdateOnly is sent as the text "Y", not as a Boolean.
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType())
                End With
                adapter.Fill(dt)
            End Using

        Catch ex As Exception
            ' A failed read leaves dt empty or partly filled, and the write phase then processes
            ' only those rows.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing a connection that never opened does not throw, so this is harmless when Open
            ' failed.
            myParentDBConn.Close()
        End Try

        Dim myDBConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Customer Group...")
            Dim c As Integer = 0
            Dim m As Integer = dt.Rows.Count

            ' The bar spans the fetched rows: with 3 rows the maximum is 3 and the text runs from
            ' [1 / 3] to [3 / 3].
            pbarMaster.Properties.Maximum = m
            pbarMaster.Position = 0

            myDBConn.Open()

            For Each row As DataRow In dt.Rows
                c += 1
                SetProgressText(String.Format("Sync Customer Group [{0} / {1}]...", c.ToString, m.ToString))

                pbarMaster.Position += 1
                ' Lets pending window messages, such as repaints of the progress bar, be handled
                ' between rows.
                Application.DoEvents()

                Using cmd As New SqlClient.SqlCommand("pfSyncIMSAcCusGroupAddNewUpdateExists", myDBConn)
                    cmd.CommandType = CommandType.StoredProcedure
                    cmd.CommandTimeout = 600

                    With cmd.Parameters
                        ' ToString turns a DBNull column into an empty string, so text parameters
                        ' never carry null.
                        .AddWithValue("AcCusGroupID", row("AcCusGroupID").ToString)
                        .AddWithValue("AcCusGroupDesc", row("AcCusGroupDesc").ToString)
                        .AddWithValue("CreateBy", row("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull, which ends the loop at this row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(row("CreateDate")))
                        .AddWithValue("EditBy", row("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(row("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(row("Stamp")))
                    End With
                    cmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' No transaction wraps the loop, so rows executed before the failing one stay written
            ' and later rows are skipped.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            myDBConn.Close()
        End Try

    End Sub

End Class
