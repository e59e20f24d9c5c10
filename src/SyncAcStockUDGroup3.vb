' Copies stock UD group 3 rows from the parent database into the company database. The constructor
' tags the instance with its sync ID, and RunProcess passes straight to SmartSyncBase. DoSyncData
' first runs the base step, then reads rows through one stored procedure on the parent connection
' and writes them one at a time through another on the target connection. Neither phase throws:
' each catches errors, sets SyncStatus to Failed and appends the message to SyncErrorLog. The
' write phase runs even when the read phase failed.
Imports System.Linq
Imports System.Text.RegularExpressions
Imports DevExpress.XtraEditors
Imports DevExpress.XtraRichEdit
Imports DevExpress.XtraSpreadsheet.Model
Imports FlexCel.Core
Imports Newtonsoft.Json

Public Class SyncAcStockUDGroup3
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)

    End Sub

    Public Sub New()

        ' Set in the constructor so the base class already has this sync type's ID when RunProcess
        ' is called.
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockUDGroup3

    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Get data from Smart Account Parent
        Dim mySyncDataTable As New DataTable
        ' If Open or Fill throws, the error is only logged and the table stays as it is. After a
        ' failed Open that means zero rows, and the write loop below does nothing.
        Dim mySqlConn As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            mySqlConn.Open()
            Using mySqlDataAdapter As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockUDGroup3Select", mySqlConn)
                mySqlDataAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' 600 seconds is ten minutes for the read.
                mySqlDataAdapter.SelectCommand.CommandTimeout = 600

                With mySqlDataAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    ' LastSyncDate comes from the base class, so the run's input depends on what
                    ' that method returns for this sync type.
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With

                mySqlDataAdapter.Fill(mySyncDataTable)
            End Using
        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ' The parent connection is closed whether the read worked or not, before the target
            ' connection is opened.
            mySqlConn.Close()
        End Try

        'Sync data into product Company DB 
        Dim mySqlTargetConn As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)

        Try
            Me.SetProgressText("Sync Stock UD Group 3...")

            Dim intRecNo As Integer = 0
            Dim intNumOfRec As Integer = mySyncDataTable.Rows.Count

            ' The maximum equals the row count and each row adds one, so the bar is full after the
            ' last row.
            pbarMaster.Properties.Maximum = intNumOfRec
            pbarMaster.Position = 0

            mySqlTargetConn.Open()
            For Each objRow As DataRow In mySyncDataTable.Rows
                intRecNo += 1
                ' With 3 rows the label shows [1 / 3], [2 / 3] and then [3 / 3].
                Me.SetProgressText(String.Format("Sync Stock UD Group 3 [{0} / {1}]...", intRecNo.ToString, intNumOfRec.ToString))
                pbarMaster.Position += 1
                ' Keeps the window responsive while the loop runs on the calling thread.
                Application.DoEvents()

                ' Each command uses the one open target connection and no transaction, so rows
                ' already written stay written if a later row fails.
                Using mySqlCmd As New SqlClient.SqlCommand("pfSyncIMSAcStockUDGroup3AddNewUpdateExists", mySqlTargetConn)
                    mySqlCmd.CommandType = CommandType.StoredProcedure
                    mySqlCmd.CommandTimeout = 600

                    With mySqlCmd.Parameters
                        ' ToString turns DBNull into an empty string, so a missing text value is
                        ' sent as empty rather than raising an error.
                        .AddWithValue("AcStockUDGroup3ID", objRow("AcStockUDGroup3ID").ToString)
                        .AddWithValue("AcStockUDGroup3Desc", objRow("AcStockUDGroup3Desc").ToString)
                        .AddWithValue("CreateBy", objRow("CreateBy").ToString)
                        ' Convert.ToDateTime and Convert.ToInt32 throw on DBNull, so a null
                        ' CreateDate, EditDate or Stamp stops the loop at that row.
                        .AddWithValue("CreateDate", Convert.ToDateTime(objRow("CreateDate")))
                        .AddWithValue("EditBy", objRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(objRow("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(objRow("Stamp")))
                        .AddWithValue("MatrixUDGroup3StockID", objRow("MatrixUDGroup3StockID").ToString)
                        .AddWithValue("MatrixUDGroup3Barcode", objRow("MatrixUDGroup3Barcode").ToString)
                    End With
                    mySqlCmd.ExecuteNonQuery()
                End Using
            Next
        Catch ex As Exception
            ' The Try wraps the whole loop, so one failing row skips every row after it and logs
            ' only that row's message.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            mySqlTargetConn.Close()
        End Try
    End Sub


End Class
