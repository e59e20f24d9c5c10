' Brings supplier groups from the parent database into the company database. The constructor sets
' the sync ID, and RunProcess defers to SmartSyncBase. DoSyncData runs the base step, reads rows
' through a stored procedure on the parent connection, then writes each row through another
' procedure on the target connection while driving the progress bar. Either phase reports failure
' only through SyncStatus and SyncErrorLog, and the write phase runs even after a failed read.
Imports System.Linq
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core
Imports Newtonsoft.Json
Imports DevExpress.XtraRichEdit

Public Class SyncAcSupGroup
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Tells the base class which sync type this instance handles.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.AcSupGroup
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The base step completes before the parent database is read.
        MyBase.DoSyncData()

        'Get data from Smart Account Parent
        Dim mySyncDataTable As New DataTable
        ' Read failures are swallowed after logging, so mySyncDataTable may have no rows when the
        ' write phase begins.
        Dim mySqlConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            mySqlConn.Open()
            Using mySqlDataAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcSupGroupSelect", mySqlConn)
                mySqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                mySqlDataAdapter.SelectCommand.CommandTimeout = 600

                With mySqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The date from the base class sets what this run reads; the other two filter
                    ' values never change.
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                mySqlDataAdapter.Fill(mySyncDataTable)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Runs even when Open failed, so the parent connection is never left open past this
            ' point.
            mySqlConn.Close()
        End Try

        'Sync data into product Company DB 
        Dim mySqlTargetConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            Me.SetProgressText("Sync Supplier Group...")

            Dim intRecNo As Integer = 0
            Dim intNumOfRec As Integer = mySyncDataTable.Rows.Count

            ' The maximum is the row count, and one step is taken per row.
            pbarMaster.Properties.Maximum = intNumOfRec
            pbarMaster.Position = 0

            mySqlTargetConn.Open()
            For Each objRow As DataRow In mySyncDataTable.Rows
                intRecNo += 1
                ' For 4 rows the label reads [1 / 4], [2 / 4], [3 / 4] and then [4 / 4].
                Me.SetProgressText(String.Format("Sync Supplier Group [{0} / {1}]...", intRecNo.ToString, intNumOfRec.ToString))
                pbarMaster.Position += 1
                ' Pumps window messages between rows so the progress display repaints.
                Application.DoEvents()

                ' No transaction wraps these calls, so groups written before an error remain in
                ' the target database.
                Using mySqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcSupGroupAddNewUpdateExists", mySqlTargetConn)
                    mySqlCmd.CommandType = CommandType.StoredProcedure
                    mySqlCmd.CommandTimeout = 600

                    With mySqlCmd.Parameters
                        .AddWithValue("AcSupGroupID", objRow("AcSupGroupID").ToString)
                        ' A null description is sent as an empty string, since DBNull.ToString
                        ' returns empty.
                        .AddWithValue("AcSupGroupDesc", objRow("AcSupGroupDesc").ToString)
                        .AddWithValue("CreateBy", objRow("CreateBy").ToString)
                        ' A null CreateDate, EditDate or Stamp makes Convert throw and ends the
                        ' loop.
                        .AddWithValue("CreateDate", Convert.ToDateTime(objRow("CreateDate")))
                        .AddWithValue("EditBy", objRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(objRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(objRow("Stamp")))
                    End With
                    mySqlCmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' One failing row stops every later row, and only its message is logged.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySqlTargetConn.Close()
        End Try
    End Sub


End Class
