''' <summary>
''' Copies stock supplier links from the parent database into this branch's database. The parent
''' select procedure receives AcClientSocketSubCompID, a new session GUID, the parent company ID and
''' an update-only flag, and fills dt. Unlike the other sync classes shown, no last sync date is
''' passed. Each row in dt is then sent to a stored procedure on the branch connection, with the
''' company ID swapped for the branch's own. An error in either phase is logged and marks the sync
''' as failed.
''' </summary>
Public Class SyncAcStockSupplierAs
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockSupplierAs
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        'Step 1
        'Get data from Parent DB
        Dim dt As New DataTable
        ' A fresh GUID is made on every run, so each run sends its own session ID to the select
        ' procedure.
        Dim strAcSessionID As String = System.Guid.NewGuid().ToString()
        ' This parent company ID is used only to select rows. Writes use BranchAcCompanyID
        ' instead.
        Dim strAcCompanyID As String = GetParentCompanyID()

        Dim ParentSQLConnection As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ParentSQLConnection.Open()

            Using SQLAdaptor As New SqlClient.SqlDataAdapter("pfSyncSubCompAcStockSupplierAsSelect", ParentSQLConnection)
                SQLAdaptor.SelectCommand.CommandType = CommandType.StoredProcedure
                SQLAdaptor.SelectCommand.CommandTimeout = 600
                Dim arrParam As SqlClient.SqlParameterCollection = SQLAdaptor.SelectCommand.Parameters
                arrParam.AddWithValue("AcClientSocketIMSID", myDBConnection.AcClientSocketSubCompID)
                arrParam.AddWithValue("AcSessionID", strAcSessionID)
                arrParam.AddWithValue("AcCompanyID", strAcCompanyID)
                arrParam.AddWithValue("IsUpdateOnly", "Y")
                SQLAdaptor.Fill(dt)
            End Using

        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ParentSQLConnection.Close()
        End Try

        'Save to client table here
        Dim SubCompSQLConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Stock Supplier...")
            Dim intProcessedRow As Integer = 0
            Dim intNoOfRowCount As Integer = dt.Rows.Count
            ' One progress step per row: 120 rows give a maximum of 120, and the text ends at [120
            ' / 120].
            pbarMaster.Properties.Maximum = intNoOfRowCount
            pbarMaster.Position = 0
            SubCompSQLConnection.Open()

            For Each dr As DataRow In dt.Rows
                intProcessedRow += 1
                SetProgressText($"Sync Stock Supplier [{intProcessedRow.ToString()} / {intNoOfRowCount.ToString()}]...")
                pbarMaster.Position += 1
                System.Windows.Forms.Application.DoEvents()

                Using SQLCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockSupplierAsAddNewUpdateExists", SubCompSQLConnection)
                    SQLCmd.CommandType = CommandType.StoredProcedure
                    SQLCmd.CommandTimeout = 600
                    Dim arrParam As SqlClient.SqlParameterCollection = SQLCmd.Parameters
                    arrParam.AddWithValue("AcStockSupplierAsID", dr("AcStockSupplierAsID").ToString())
                    ' Each supplier row is re-keyed from the parent company to the branch company.
                    ' The stock, UOM and supplier IDs are passed unchanged.
                    arrParam.AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                    arrParam.AddWithValue("AcStockID", dr("AcStockID").ToString())
                    arrParam.AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString())
                    arrParam.AddWithValue("AcSupplierID", dr("AcSupplierID").ToString())
                    ' PurchasePriority and Stamp go through Convert.ToInt32, which throws on
                    ' DBNull and ends the loop at that row.
                    arrParam.AddWithValue("PurchasePriority", Convert.ToInt32(dr("PurchasePriority")))
                    arrParam.AddWithValue("SupplierSKU", dr("SupplierSKU").ToString())
                    ' SupplierPrice is passed as text produced with the invariant culture, so
                    ' 12.5 stays "12.5" whatever this machine's culture is.
                    arrParam.AddWithValue("SupplierPrice", Convert.ToString(dr("SupplierPrice"), System.Globalization.CultureInfo.InvariantCulture))
                    arrParam.AddWithValue("Remark", dr("Remark").ToString())
                    arrParam.AddWithValue("CreateBy", dr("CreateBy").ToString())
                    arrParam.AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                    arrParam.AddWithValue("EditBy", dr("EditBy").ToString())
                    arrParam.AddWithValue("EditDate", Convert.ToDateTime(dr("EditDate")))
                    arrParam.AddWithValue("Stamp", Convert.ToInt32(dr("Stamp")))
                    ' IsActive is passed as the column's text form, not as a Boolean.
                    arrParam.AddWithValue("IsActive", dr("IsActive").ToString())
                    SQLCmd.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            ' Rows written before the failing one are not undone, since no transaction is opened
            ' here.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SubCompSQLConnection.Close()
        End Try

    End Sub

End Class
