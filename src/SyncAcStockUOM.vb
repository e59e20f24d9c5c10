' Brings stock units of measure from the parent database into the company database in two phases
' inside DoSyncData. The read phase fills a DataTable from a stored procedure on the parent
' connection. The write phase passes each row to a second procedure on the target connection while
' updating the progress bar and label. Failures in either phase are recorded in SyncStatus and
' SyncErrorLog rather than thrown, and the write phase still runs after a failed read.
Imports System.Linq
Imports DevExpress.XtraEditors
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core
Imports Newtonsoft.Json
Imports DevExpress.XtraRichEdit

Public Class SyncAcStockUOM
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Identifies the sync type to SmartSyncBase before RunProcess is called.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockUOM
    End Sub

    Protected Overrides Sub DoSyncData()
        ' The inherited step runs before either connection here is opened.
        MyBase.DoSyncData()

        'Get data from Smart Account Parent
        Dim mySyncDataTable As New DataTable
        Dim mySqlConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            mySqlConn.Open()
            ' The Using disposes the adapter, but the connection is closed separately in Finally
            ' because it was created outside the Using.
            Using mySqlDataAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockUOMSelect", mySqlConn)
                mySqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                mySqlDataAdapter.SelectCommand.CommandTimeout = 600

                With mySqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' The only value that changes between runs is this date from the base class;
                    ' the other two are fixed.
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                mySqlDataAdapter.Fill(mySyncDataTable)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' Closing here also covers the case where Open itself threw.
            mySqlConn.Close()
        End Try

        'Sync data into product Company DB 
        Dim mySqlTargetConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            Me.SetProgressText("Sync Stock UOM...")

            Dim intRecNo As Integer = 0
            Dim intNumOfRec As Integer = mySyncDataTable.Rows.Count

            ' Resetting to zero each run means a second run starts with an empty bar. With no
            ' rows, both maximum and position are 0.
            pbarMaster.Properties.Maximum = intNumOfRec
            pbarMaster.Position = 0

            mySqlTargetConn.Open()
            For Each objRow As DataRow In mySyncDataTable.Rows
                intRecNo += 1
                ' For 10 rows the label runs from [1 / 10] to [10 / 10].
                Me.SetProgressText(String.Format("Sync Stock UOM [{0} / {1}]...", intRecNo.ToString, intNumOfRec.ToString))
                pbarMaster.Position += 1
                Application.DoEvents()

                ' One command per row on a shared open connection with no transaction, so partial
                ' progress is kept on failure.
                Using mySqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcStockUOMAddNewUpdateExists", mySqlTargetConn)
                    mySqlCmd.CommandType = CommandType.StoredProcedure
                    mySqlCmd.CommandTimeout = 600

                    With mySqlCmd.Parameters
                        ' Null text columns become empty strings through ToString.
                        .AddWithValue("AcStockUOMID", objRow("AcStockUOMID").ToString)
                        .AddWithValue("AcStockUOMDesc", objRow("AcStockUOMDesc").ToString)
                        .AddWithValue("CreateBy", objRow("CreateBy").ToString)
                        ' A DBNull date or stamp makes Convert throw, which ends the whole loop.
                        .AddWithValue("CreateDate", Convert.ToDateTime(objRow("CreateDate")))
                        .AddWithValue("EditBy", objRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(objRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(objRow("Stamp")))
                    End With
                    mySqlCmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' Only the first failing row's message is logged, because the loop stops there.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySqlTargetConn.Close()
        End Try
    End Sub


End Class
