' Copies stock POS images for the parent company from the parent database into this branch's
' database, in two phases. The first phase reads only key and audit columns into dt, limited to
' rows edited on or after the date from GetLastSyncDateByType. The second phase walks dt, loads
' each image with its own query on the parent connection, and passes the image and keys to a
' stored procedure on the branch connection. dt is the only state the two phases share, and the
' parent connection is closed between them and opened again.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Public Class SyncAcStockPosImage
    Inherits SmartSyncBase

    Public Overrides Sub RunProcess(paramAcDBConnection As AcDBConnection, paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramAcDBConnection, paramSyncTriggerMethod)
    End Sub

    Sub New()
        AcClientSocketSyncID = AcClientSocketSyncIDEnum.StockImage
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim dt As New DataTable
        ' The parent's company ID is used only to read. Writes use BranchAcCompanyID, so each row
        ' is re-keyed from the parent company to the branch company.
        Dim strAcCompanyID As String = GetParentCompanyID()

        Dim ParentSQLConnection As New SqlClient.SqlConnection(myDBConnection.ParentDBConnectionString)
        Try
            ParentSQLConnection.Open()

            ' ImageDisplay is left out here so dt carries only keys and audit columns. The ORDER
            ' BY fixes the order in which rows are written and counted.
            Dim strSQL As String = "SELECT AcCompanyID, AcStockID, AcStockUOMID, CreateBy, CreateDate," &
                " EditBy FROM AcStockPosImage" &
                " WHERE AcCompanyID = @AcCompanyID" &
                " AND EditDate >= @LastSyncDate" &
                " ORDER BY AcCompanyID, AcStockID, AcStockUOMID"
            Using SQLAdaptor As New SqlClient.SqlDataAdapter(strSQL, ParentSQLConnection)
                SQLAdaptor.SelectCommand.CommandType = CommandType.Text
                ' CommandTimeout is in seconds, so the query may run up to ten minutes before it
                ' fails.
                SQLAdaptor.SelectCommand.CommandTimeout = 600
                Dim arrParam As SqlClient.SqlParameterCollection = SQLAdaptor.SelectCommand.Parameters
                arrParam.AddWithValue("AcCompanyID", strAcCompanyID)
                arrParam.AddWithValue("LastSyncDate", GetLastSyncDateByType())
                SQLAdaptor.Fill(dt)
            End Using

        Catch ex As Exception
            ' A failure here is logged but does not stop the write phase. If the connection never
            ' opened, dt is empty and the loop writes nothing.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            ParentSQLConnection.Close()
        End Try

        'Save to client table here
        Dim SubCompSQLConnection As New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        Try
            SetProgressText("Sync Stock Image...")
            Dim intProcessedRow As Integer = 0
            Dim intNoOfRowCount As Integer = dt.Rows.Count

            ' The bar's maximum is the row count and each row adds one, so with 250 rows it ends
            ' at 250. With no rows, both stay at zero.
            pbarMaster.Properties.Maximum = intNoOfRowCount
            pbarMaster.Position = 0

            SubCompSQLConnection.Open()
            ' The parent connection is opened again because the first phase closed it, and each
            ' row's image query runs on it.
            ParentSQLConnection.Open()

            For Each dr As DataRow In dt.Rows

                intProcessedRow += 1
                SetProgressText($"Sync Stock Image [{intProcessedRow.ToString()} / {intNoOfRowCount.ToString()}]...")
                pbarMaster.Position += 1
                ' DoEvents lets the form repaint and handle pending messages between rows while
                ' this loop runs.
                System.Windows.Forms.Application.DoEvents()

                'Retrieve Image from Parent DB
                Dim strSQL As String = "SELECT ImageDisplay FROM AcStockPosImage" &
                    " WHERE AcCompanyID = @AcCompanyID" &
                    " AND AcStockID = @AcStockID" &
                    " AND AcStockUOMID = @AcStockUOMID"
                Dim dt1 As New DataTable
                Using SQLAdaptor As New SqlClient.SqlDataAdapter(strSQL, ParentSQLConnection)
                    SQLAdaptor.SelectCommand.CommandType = CommandType.Text
                    SQLAdaptor.SelectCommand.CommandTimeout = 600
                    Dim arrParam As SqlClient.SqlParameterCollection = SQLAdaptor.SelectCommand.Parameters
                    arrParam.AddWithValue("AcCompanyID", strAcCompanyID)
                    arrParam.AddWithValue("AcStockID", dr("AcStockID").ToString())
                    arrParam.AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString())
                    SQLAdaptor.Fill(dt1)
                End Using

                ' If no image row matches the key, the row is skipped without an error. If several
                ' rows match, only the first image is used.
                If dt1.Rows.Count > 0 Then

                    Using SQLCmd As New SqlClient.SqlCommand("pfSyncSubCompAcStockPOSImageAddNewUpdateExists", SubCompSQLConnection)
                        SQLCmd.CommandType = CommandType.StoredProcedure
                        SQLCmd.CommandTimeout = 600
                        Dim arrParam As SqlClient.SqlParameterCollection = SQLCmd.Parameters
                        arrParam.AddWithValue("AcCompanyID", myDBConnection.BranchAcCompanyID)
                        arrParam.AddWithValue("AcStockID", dr("AcStockID").ToString())
                        arrParam.AddWithValue("AcStockUOMID", dr("AcStockUOMID").ToString())
                        arrParam.AddWithValue("CreateBy", dr("CreateBy").ToString())
                        arrParam.AddWithValue("CreateDate", Convert.ToDateTime(dr("CreateDate")))
                        arrParam.AddWithValue("EditBy", dr("EditBy").ToString())
                        ' ImageDisplay is passed on as the object read from the parent, with no
                        ' conversion.
                        arrParam.AddWithValue("ImageDisplay", dt1.Rows(0)("ImageDisplay"))
                        SQLCmd.ExecuteNonQuery()
                    End Using
                End If
            Next

        Catch ex As Exception
            ' Any error ends the loop at the failing row. Rows written before it stay written,
            ' since no transaction is opened here.
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
        Finally
            SubCompSQLConnection.Close()
            ParentSQLConnection.Close()
        End Try
    End Sub

    Private Function Serialize(objectToSerialize() As Object) As Byte()
        Dim formatter As BinaryFormatter = New BinaryFormatter
        Dim stream As MemoryStream = New MemoryStream
        formatter.Serialize(stream, objectToSerialize)
        Return stream.ToArray
    End Function

End Class
