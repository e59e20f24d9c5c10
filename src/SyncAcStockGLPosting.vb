' Copies stock GL posting records from the parent database into the local database. Each record
' holds sales, purchase, return and discount account numbers for a posting code. DoSyncData
' fetches changed rows for the parent company through one stored procedure. It then writes them
' one at a time through another procedure on a single local connection, reporting progress per
' row. Failures set SyncStatus to Failed and log the message to SyncErrorLog.
Imports System.Data.SqlClient

Public Class SyncAcStockGLPosting
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(ByVal paramAcDBConnection As AcDBConnection, ByVal paramSyncTriggerMethod As SmartSyncBase.SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        Me.AcClientSocketSyncID = SmartSyncBase.AcClientSocketSyncIDEnum.StockGLPosting

    End Sub

#Region "Sync Master Method (Specific)"

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim myDTStockGLPosting As New DataTable
        Dim NewGuid As String = System.Guid.NewGuid.ToString
        ' The parent company ID only filters the fetch; each local write uses the branch company
        ' ID instead.
        Dim AcCompanyID As String = Me.GetParentCompanyID
        Dim myDBParent As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            myDBParent.Open()
            Using SqlDA As New SqlClient.SqlDataAdapter("pfSyncIMSAcStockGLPostingSelect", myDBParent)
                SqlDA.SelectCommand.CommandType = CommandType.StoredProcedure
                SqlDA.SelectCommand.CommandTimeout = 600
                With SqlDA.SelectCommand.Parameters
                    ' This procedure takes the subsidiary ID under the name
                    ' AcClientSocketSubCompID and also takes AcCompanyID, unlike the department
                    ' and group fetches.
                    .AddWithValue("AcClientSocketSubCompID", myDBConnection.AcClientSocketSubCompID)
                    .AddWithValue("AcCompanyID", AcCompanyID)
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", Me.GetLastSyncDateByType)
                End With
                SqlDA.Fill(myDTStockGLPosting)
            End Using
        Catch ex As Exception
            ' A fetch failure does not return, so the write loop still runs over whatever rows
            ' were filled, possibly none.
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

        Finally
            myDBParent.Close()
        End Try

        Dim myDBLocal As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            Me.SetProgressText("Sync Stock GL Posting...")

            Dim RowsProcessed As Integer = 0
            Dim RowsSum As Integer = myDTStockGLPosting.Rows.Count
            ' Maximum matches the row count and Position advances once per row, so 10 rows move it
            ' from 0 to 10.
            pbarMaster.Properties.Maximum = RowsSum
            pbarMaster.Position = 0

            myDBLocal.Open()
            For Each MyRow As DataRow In myDTStockGLPosting.Rows
                RowsProcessed += 1
                Me.SetProgressText(String.Format("Sync Stock GL Posting [{0} / {1}]...", RowsProcessed.ToString, RowsSum.ToString))

                pbarMaster.Position += 1
                Application.DoEvents()
                Using SQLCMD As New SqlClient.SqlCommand("pfSyncIMSAcStockGLPostingAddNewUpdateExists", myDBLocal)
                    SQLCMD.CommandType = CommandType.StoredProcedure
                    SQLCMD.CommandTimeout = 600

                    With SQLCMD.Parameters
                        .AddWithValue("AcStockGLPostingGUID", MyRow("AcStockGLPostingGUID").ToString)
                        ' The parent row's company is replaced by the local branch company, so
                        ' each posting code is stored under the branch's ID.
                        .AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        .AddWithValue("AcStockGLPostingID", MyRow("AcStockGLPostingID").ToString)
                        .AddWithValue("AcStockGLPostingDesc", MyRow("AcStockGLPostingDesc").ToString)
                        .AddWithValue("AccountNoSales", MyRow("AccountNoSales").ToString)
                        .AddWithValue("AccountNoSalesReturn", MyRow("AccountNoSalesReturn").ToString)
                        .AddWithValue("AccountNoPurchase", MyRow("AccountNoPurchase").ToString)
                        .AddWithValue("AccountNoPurchaseReturn", MyRow("AccountNoPurchaseReturn").ToString)
                        .AddWithValue("CreateBy", MyRow("CreateBy").ToString)
                        ' Convert.ToDateTime throws on DBNull, so a null CreateDate or EditDate
                        ' stops the loop at that row; string columns instead become empty strings
                        ' through ToString.
                        .AddWithValue("CreateDate", Convert.ToDateTime(MyRow("CreateDate")))
                        .AddWithValue("EditBy", MyRow("EditBy").ToString)
                        .AddWithValue("EditDate", Convert.ToDateTime(MyRow("EditDate")))
                        .AddWithValue("AccountNoSalesDiscount", MyRow("AccountNoSalesDiscount").ToString)
                        .AddWithValue("AccountNoPurchaseDiscount", MyRow("AccountNoPurchaseDiscount").ToString)
                    End With

                    ' Rows are written one call at a time without a transaction, so those done
                    ' before an error stay written and the rest are skipped.
                    SQLCMD.ExecuteNonQuery()
                End Using
            Next

        Catch ex As Exception
            Me.SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)

            Exit Sub
        Finally
            myDBLocal.Close()
        End Try

    End Sub


#End Region
End Class
