' Exports stock transit documents. A "GetData" procedure returns the DocumentNo values due for
' export. For each one, a "SyncData" procedure returns OutputRow lines that are written, in order,
' to a file named from that document number. A successful document is registered through
' pfAcWMSBCSExportAddNewUpdateExists under the type "Stock Transit". A failing one sets the task
' status to Failed, is passed to pfAcWMSBCSExportRemove and logged, and processing continues with
' the next. All commands share one connection that is opened first and closed last.
Imports System.Text

Public Class WMSBCSTaskRun_Export_Stock_Transit
    Inherits WMSBCSTaskBase

    Public Overrides Sub RunProcess(paramSyncTriggerMethod As SyncTriggerMethodEnum)
        MyBase.RunProcess(paramSyncTriggerMethod)
    End Sub

    Public Sub New()
        ' Identifies this task when resolving procedure names, and is passed to both procedures.
        AcWMSBCSTaskMID = WMSBCSTaskEnum.WMSBCS_EXP_STOCK_TRANSIT
    End Sub

    Protected Overrides Sub DoSyncData()
        MyBase.DoSyncData()

        Dim SQLConn As SqlClient.SqlConnection = New SqlClient.SqlConnection(myDBConnection.DBConnectionString)
        ' The connection is opened outside the Try, so an open failure propagates to the caller
        ' rather than reaching the log.
        SQLConn.Open()

        Dim dtData As DataTable = New DataTable

        Try

            Dim DBName, DBParameter, SyncName, SyncProcName As String
            DBName = "GetData"
            DBParameter = "pfGetWMSBCSAcStockTransitSelect"
            SyncName = "SyncData"
            SyncProcName = "pfSyncWMSBCSAcStockTransitSelect"
            ' Each procedure name starts as a literal and is replaced by what
            ' GetWMSTaskStoredProcName returns for this task and key.
            DBParameter = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, DBName, DBParameter)
            SyncProcName = GetWMSTaskStoredProcName(AcWMSBCSTaskMID.ToString, SyncName, SyncProcName)

            Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(DBParameter, SQLConn)
                da.SelectCommand.CommandType = CommandType.StoredProcedure
                da.SelectCommand.CommandTimeout = 600
                With da.SelectCommand.Parameters
                    .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                    .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                    ' Both procedures receive "Y" and the date from GetLastSyncDateByType, so the
                    ' list and each document's rows are filtered the same way.
                    .AddWithValue("IsUpdateOnly", "Y")
                    .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                End With
                da.Fill(dtData)
            End Using

            If dtData.Rows.Count = 0 Then
                AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
            End If

            For Each dr As DataRow In dtData.Rows

                ' Requires a DocumentNo column. The value is sent to the second procedure, used
                ' for the file name and recorded afterwards.
                Dim str_DocumentNo As String = dr.Item("DocumentNo").ToString

                Dim dt As DataTable = New DataTable
                Dim sb_Data As StringBuilder = New StringBuilder

                If dtData.Rows.Count = 0 Then
                    AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, Err_Msg_Export, String.Empty)
                Else
                    Try
                        ' Runs on the same open connection, since the list adapter was disposed
                        ' when its Using block ended.
                        Using da As SqlClient.SqlDataAdapter = New SqlClient.SqlDataAdapter(SyncProcName, SQLConn)
                            da.SelectCommand.CommandType = CommandType.StoredProcedure
                            da.SelectCommand.CommandTimeout = 600
                            With da.SelectCommand.Parameters
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcWMSBCSTaskMID", AcWMSBCSTaskMID.ToString)
                                .AddWithValue("IsUpdateOnly", "Y")
                                .AddWithValue("LastSyncDate", GetLastSyncDateByType)
                                .AddWithValue("DocumentNo", str_DocumentNo)
                            End With
                            da.Fill(dt)
                        End Using

                        For Each dr2 As DataRow In dt.Rows
                            sb_Data.AppendLine(dr2.Item("OutputRow").ToString)
                        Next

                        ' The file name is ExportPath followed directly by GetFileName's result,
                        ' so ExportPath needs its trailing separator.
                        Dim str_FileName As String = String.Format("{0}{1}", ExportPath, GetFileName(str_DocumentNo))

                        Dim writer As System.IO.StreamWriter = New System.IO.StreamWriter(str_FileName, True)

                        Using (writer)
                            ' TrimEnd removes the final line break from the last AppendLine. The
                            ' writer appends, so an existing file keeps its earlier content.
                            writer.Write(sb_Data.ToString.TrimEnd)
                            writer.Close()
                        End Using

                        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcWMSBCSExportAddNewUpdateExists", SQLConn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 600
                            With cmd.Parameters
                                .AddWithValue("DocumentType", "Stock Transit")
                                .AddWithValue("DocumentNo", str_DocumentNo)
                                .AddWithValue("AcWMSBCSProjectMID", AcWMSBCSProjectMID)
                                .AddWithValue("AcUserID", "SMART")
                            End With
                            cmd.ExecuteNonQuery()
                        End Using

                        ' Logs the file with the document's row count as both count arguments.
                        AddToTaskLog(str_FileName, dt.Rows.Count, dt.Rows.Count, 0, String.Empty, sb_Data.ToString)

                    Catch ex As Exception
                        ' The status change is task-wide: one failed document leaves the whole run
                        ' Failed even if the rest succeed.
                        SyncStatus = SyncStatusEnum.Failed
                        SyncErrorLog.AppendLine(ex.Message)

                        ' If this call throws too, the exception escapes the loop to the outer
                        ' catch, and later documents are not processed.
                        Using cmd As SqlClient.SqlCommand = New SqlClient.SqlCommand("pfAcWMSBCSExportRemove", SQLConn)
                            cmd.CommandType = CommandType.StoredProcedure
                            cmd.CommandTimeout = 600
                            With cmd.Parameters
                                .AddWithValue("DocumentType", "Stock Transit")
                                .AddWithValue("DocumentNo", str_DocumentNo)
                            End With
                            cmd.ExecuteNonQuery()
                        End Using

                        ' dt may be empty or partly filled here, depending on which step failed.
                        AddToTaskLog(String.Empty, dt.Rows.Count, 0, 0, ex.Message, sb_Data.ToString)
                    End Try
                End If

            Next


        Catch ex As Exception
            SyncStatus = SyncStatusEnum.Failed
            SyncErrorLog.AppendLine(ex.Message)
            ' Logged with the size of the document list, not the number of documents exported.
            AddToTaskLog(String.Empty, dtData.Rows.Count, 0, 0, ex.Message, String.Empty)
        End Try

        SQLConn.Close()
    End Sub
   
End Class
