''' <summary>
''' Copies stock barcode rows from the parent database into the branch database in two phases.
''' First, a select procedure runs on the parent connection with a fresh session GUID and the parent
''' company ID, and its rows go into DtSync. Then the branch connection calls a write procedure once
''' per buffered row, updating a progress label and bar as it goes. Each phase catches its own
''' exception, sets SyncStatus to Failed and appends the message to SyncErrorLog. The second phase
''' runs even when the first one failed.
''' </summary>
Public Class SyncAcStockBarcode
    Inherits SmartSyncBase

    ''' <summary>
    ''' Adds nothing to the base run; it only forwards both arguments.
    ''' </summary>
    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockBarcode
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim DtSync As New DataTable
        ' A new GUID is made on every call, so each run sends the select procedure a distinct
        ' session ID.
        Dim myAcSessionID As String = System.Guid.NewGuid.ToString
        Dim myAcCompanyID As String = GetParentCompanyID()

        Dim ParentSqlConnect As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)

        Try
            ParentSqlConnect.Open()

            Using SqlAdapter As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockBarcodeSelect", ParentSqlConnect)
                SqlAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
                ' The timeout is 600 seconds (ten minutes) instead of SqlCommand's 30-second
                ' default.
                SqlAdapter.SelectCommand.CommandTimeout = 600

                With SqlAdapter.SelectCommand.Parameters
                    .AddWithValue("AcClientSocketIMSID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcSessionID", myAcSessionID)
                    .AddWithValue("AcCompanyID", myAcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                End With

                SqlAdapter.Fill(DtSync)
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            ' Closing is harmless when Open failed, because closing an unopened SqlConnection does
            ' not throw.
            ParentSqlConnect.Close()

        End Try

        Dim SqlConnect As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Stock Multi Barcode...")

            Dim mySyncCount As Integer = 0
            Dim myTotalSyncCount As Integer = DtSync.Rows.Count
            ' Maximum equals the row count and the position advances once per row. With 3 rows the
            ' label reads [1 / 3] to [3 / 3] and the bar ends full. With 0 rows the loop never
            ' runs, but the branch connection is still opened.
            pbarMaster.Properties.Maximum = myTotalSyncCount
            pbarMaster.Position = 0

            SqlConnect.Open()
            For Each DR As DataRow In DtSync.Rows

                mySyncCount += 1
                SetProgressText(String.Format("Sync Stock Multi Barcode [{0} / {1}]...", mySyncCount.ToString, myTotalSyncCount.ToString))
                pbarMaster.Position += 1
                ' Lets the window handle pending messages so the label and bar repaint during this
                ' blocking loop.
                Application.DoEvents()

                Using SqlCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockBarcodeAddNewUpdateExists", SqlConnect)
                    SqlCmd.CommandType = CommandType.StoredProcedure
                    SqlCmd.CommandTimeout = 600

                    With SqlCmd.Parameters
                        .AddWithValue("AcStockBarcodeID", DR("AcStockBarcodeID").ToString)
                        ' The company ID comes from the branch connection rather than the row, so
                        ' every written row carries the branch's company.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AcStockID", DR("AcStockID").ToString)
                        .AddWithValue("AcStockUOMID", DR("AcStockUOMID").ToString)
                        .AddWithValue("Barcode", DR("Barcode").ToString)
                        .AddWithValue("CreateBy", DR("CreateBy").ToString)
                        ' Convert.ToDateTime and Convert.ToInt32 throw on DBNull, while ToString
                        ' turns DBNull into an empty string. A bad row ends the loop, and rows
                        ' already written stay written because no transaction wraps them.
                        .AddWithValue("CreateDate", Convert.ToDateTime(DR("CreateDate")))
                        .AddWithValue("EditBy", DR("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(DR("EditDate")))
                        .AddWithValue("Stamp", Convert.ToInt32(DR("Stamp")))
                    End With

                    SqlCmd.ExecuteNonQuery()
                End Using

            Next

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            SqlConnect.Close()

        End Try

    End Sub

End Class
